/*
 * Formats PC/SC log entries as one line each and writes them to Trace. Each line holds the time of
 * day to the millisecond, the level in brackets, then the text. Every overload ends in Log(string,
 * LogLevel), so all entries share that layout.
 */
using System;
using System.Diagnostics;

namespace libPCSC
{
    public enum LogLevel { Debug, Verbose, Information, Warning, Error }

    /// <summary>
    /// Logging of the PC/SC calls and APDUs. Entries go to System.Diagnostics.Trace, so the host decides where they end up
    /// by adding a trace listener. Safe to call from several threads.
    /// </summary>
    public class pcscLogging
    {
        public void Log(string message, LogLevel level)
        {
            // For example, a command APDU logs as "14:02:07.315 [Debug] => 00A4000C023F00".
            Trace.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " [" + level + "] " + message);
        }

        public void Log(string caption, string value, LogLevel level)
        {
            Log(caption + value, level);
        }

        public void Log(string caption, string[] values, LogLevel level)
        {
            // A null array logs as the word null instead of reaching string.Join.
            Log(caption + (values == null ? "null" : string.Join(", ", values)), level);
        }

        public void Log(string caption, byte[] data, LogLevel level)
        {
            Log(caption + Hex(data), level);
        }

        public void LogSep(string message, LogLevel level)
        {
            Log("-------- " + message, level);
        }

        public void LogAsHex(string caption, nuint value, LogLevel level)
        {
            Log(caption + "0x" + value.ToString("X"), level);
        }

        public void LogResult(uint result)
        {
            // The uint is cast to PCSC_RETURN, so a code outside the enum prints as a number where
            // the name would be.
            LogResult((PCSC_RETURN)result);
        }

        public void LogResult(PCSC_RETURN result)
        {
            Log("Result: 0x" + ((uint)result).ToString("X8") + " " + result, LogLevel.Debug);
        }

        public void LogAPDU(byte[] apdu, bool isCommand)
        {
            Log((isCommand ? "=> " : "<= ") + Hex(apdu), LogLevel.Debug);
        }

        static string Hex(byte[] data)
        {
            // Hex digits come out upper case with no separators, and a null array logs as null.
            return data == null ? "null" : Convert.ToHexString(data);
        }
    }
}
