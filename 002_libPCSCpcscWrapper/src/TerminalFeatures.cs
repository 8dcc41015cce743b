using System;
using System.Collections.Generic;

namespace libPCSC
{
    /// <summary>
    /// The features a reader reports to GET_FEATURE_REQUEST (PC/SC part 10): feature tag to control code.
    /// </summary>
    public class TerminalFeatures
    {
        public readonly Dictionary<byte, uint> Features = new Dictionary<byte, uint>();

        public TerminalFeatures()
        {
        }

        /// <summary>
        /// The answer is a list of TLVs: tag, length 4, control code high byte first.
        /// </summary>
        public TerminalFeatures(byte[] buffer, nuint length)
        {
            for (int i = 0; i + 6 <= (int)length; i += 2 + buffer[i + 1])
            {
                Features[buffer[i]] = (uint)(buffer[i + 2] << 24 | buffer[i + 3] << 16 | buffer[i + 4] << 8 | buffer[i + 5]);
            }
        }
    }
}
