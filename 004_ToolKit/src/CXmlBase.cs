/*
 * Saves a derived type T as XML with Write and loads it with static Read, which returns a new T
 * when the file is missing. Both call init, which keeps the path and whether the file existed in
 * static fields shared by every instance of the same CXmlBase<T>.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace ToolKit
{
    public abstract class CXmlBase<T> where T : new()
    {
        private static Boolean bFileExist = false;
        private static String File_;
        /// <summary>
        /// Reports the result of the latest init for this T, so after Write it tells whether the
        /// file existed before it was overwritten.
        /// </summary>
        public Boolean FileExist { get { return bFileExist; } }
        private static void init(String f)
        {
            File_ = f;
            bFileExist = File.Exists(File_);
        }

        public void Write(String f)
        {
            init(f);
            XmlSerializer serializer = new XmlSerializer(typeof(T));
            TextWriter writer = new StreamWriter(File_);
            // The serializer is built for T, so the instance must itself be a T.
            serializer.Serialize(writer, this);
            writer.Close();
        }

        public static T Read(String f)
        {
            init(f);
            T Data = default(T);
            if (bFileExist)
            {
                XmlSerializer serializer = new XmlSerializer(typeof(T));
                TextReader reader = new StreamReader(File_);
                Data = (T)serializer.Deserialize(reader);
                reader.Close();
            }
            else Data = new T();
            return Data;
        }
    }
}
