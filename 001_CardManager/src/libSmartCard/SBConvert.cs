using System;
using System.Linq;
using System.Text;

namespace libSmartCard
{
    /// <summary>
    /// Conversions between hex strings, text and bytes.
    /// </summary>
    public static class SBConvert
    {
        /// <summary>
        /// "3F00DF15" = 3F 00 DF 15; an odd count of digits gets a leading 0 ("800" = 08 00).
        /// </summary>
        public static byte[] HexStringToByte(string hex)
        {
            return Convert.FromHexString(hex.Length % 2 == 0 ? hex : "0" + hex);
        }

        public static int HexStringToInt(string hex)
        {
            return Convert.ToInt32(hex, 16);
        }

        /// <summary>
        /// Two upper-case hex digits per byte, no separators.
        /// </summary>
        public static string HexValuesToHexString(byte[] data)
        {
            return Convert.ToHexString(data);
        }

        /// <summary>
        /// The bytes as text for a hex dump: printable ASCII as it is, every other byte as '.'.
        /// </summary>
        public static string HexValuesToString(byte[] data)
        {
            return new string(data.Select(b => b >= 0x20 && b < 0x7F ? (char)b : '.').ToArray());
        }

        /// <summary>
        /// The text's UTF-8 bytes.
        /// </summary>
        public static byte[] StringToHexValues(string s)
        {
            return Encoding.UTF8.GetBytes(s);
        }

        public static byte[] Combine(params byte[][] arrays)
        {
            return arrays.SelectMany(array => array).ToArray();
        }
    }
}
