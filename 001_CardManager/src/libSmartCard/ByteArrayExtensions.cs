using System;
using System.Linq;

namespace libSmartCard
{
    public static class ByteArrayExtensions
    {
        /// <summary>
        /// The data with pad bytes in front up to length bytes (01 00 01 to 8 = 00 00 00 00 00 01 00 01);
        /// longer data stays as it is.
        /// </summary>
        public static byte[] LeftPad(this byte[] data, int length, byte pad)
        {
            return Enumerable.Repeat(pad, Math.Max(0, length - data.Length)).Concat(data).ToArray();
        }
    }
}
