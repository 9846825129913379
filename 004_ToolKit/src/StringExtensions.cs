using System.Globalization;

namespace ToolKit
{
    public static class StringExtensions
    {
        /// <summary>
        /// The first length characters, or the whole string when it is shorter.
        /// </summary>
        public static string Left(this string s, int length)
        {
            return s.Length <= length ? s : s.Substring(0, length);
        }

        /// <summary>
        /// The decimal number that the text holds, e.g. "16384" gives 16384; other text throws.
        /// </summary>
        public static int ToInteger(this string s)
        {
            return int.Parse(s, CultureInfo.InvariantCulture);
        }
    }
}
