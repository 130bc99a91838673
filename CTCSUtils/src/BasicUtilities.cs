using System;
using System.Text;

namespace CTCSUtils
{
    public static class BasicUtilities
    {
        /// <summary>
        /// Base64 of the string's bytes in the system's default (ANSI) code page, not UTF-16.
        /// </summary>
        public static string StringToBase64String(string sInput)
        {
            return Convert.ToBase64String(Encoding.Default.GetBytes(sInput ?? string.Empty));
        }
    }
}
