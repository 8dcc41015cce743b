using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace libPCSC
{
    public static class HelperClass
    {
        public static bool Is64BitRuntime()
        {
            return Environment.Is64BitProcess;
        }

        /// <summary>
        /// The control code of a reader function: Windows' CTL_CODE, or pcsc-lite's SCARD_CTL_CODE(function) elsewhere.
        /// </summary>
        public static nuint CTL_CODE(int deviceType, int function, int method, int access)
        {
            if (!OperatingSystem.IsWindows())
                return (nuint)(0x42000000 + function);
            return (nuint)((deviceType << 16) | (access << 14) | (function << 2) | method);
        }

        public static byte HiByte(int value)
        {
            return (byte)(value >> 8);
        }

        public static byte LoByte(int value)
        {
            return (byte)value;
        }

        public static byte[] HexStringToByte(string hex)
        {
            return Convert.FromHexString(hex);
        }

        /// <summary>
        /// Text such as a PIN as its ASCII bytes.
        /// </summary>
        public static byte[] StringToHexValues(string text)
        {
            return Encoding.ASCII.GetBytes(text);
        }

        public static string HexValuesToHexString(byte[] data)
        {
            return Convert.ToHexString(data);
        }

        public static string HexValuesToHexString(byte[] data, int maxBytes)
        {
            return Convert.ToHexString(data, 0, Math.Min(data.Length, maxBytes));
        }

        /// <summary>
        /// The data without its leading trimByte bytes.
        /// </summary>
        public static byte[] Trim(byte trimByte, byte[] data)
        {
            return data.SkipWhile(b => b == trimByte).ToArray();
        }
    }

    /// <summary>
    /// Maps the wrapper's winscard.dll to pcsc-lite (libpcsclite.so.1) where there is no winscard.dll.
    /// </summary>
    public static class DllMap
    {
        public static void Register(Assembly assembly)
        {
            NativeLibrary.SetDllImportResolver(assembly, (name, asm, path) =>
                name == "winscard.dll" && !OperatingSystem.IsWindows() ? NativeLibrary.Load("libpcsclite.so.1") : IntPtr.Zero);
        }
    }
}
