/*
 * XORs bytes with a repeating key, keeping a position that advances per byte and wraps to the
 * start, so the same data run again from the same position comes back restored.
 */
using System;
using System.Linq;

namespace ToolKit.Encryption {
    public class CCrypt {
        #region public variables
        public byte[] Key { get; private set;}
        public Int32 index;
        public Int32 Index {
            get {
                return index;
            }

            private set {
                // Any value at or past the key length becomes 0; with a 3-byte key, 2 advances to
                // 3 and wraps to 0.
                index = (value < Key.Count())
                    ? value
                    : 0;
            }
        }
        #endregion

        #region constructor
        public CCrypt(byte[] key) {
            Key = key;
            Index = 0;
        }
        #endregion

        #region public functions
        public void Reset(byte[] key = null) {
            if (key != null)
                Key = key;

            Index = 0;
        }


        public byte Crypt(byte data) {
            // The post-increment goes through the wrapping setter.
            return (byte)(data ^ Key[Index++]); // next byte xor'ed with key
        } // public byte Crypt(byte data)


        /// <summary>
        /// Continues from the current position; call Reset first to start at key byte 0.
        /// </summary>
        public byte[] Crypt(byte[] data) {
            byte[] result = new byte[data.Count()];
            for (var i = 0; i < data.Count(); i++)
                result[i] = Crypt(data[i]);
            return result;
        } // public byte[] Crypt(byte[] data) {
        #endregion
    } // public class CCrypt
} // namespace ToolKit.Encryption
