using System;
using System.Globalization;
using System.Text;

namespace libASN1
{
    /// <summary>
    /// UTF8String.
    /// </summary>
    public class asn1UTF8string : asn1
    {
        public asn1UTF8string(byte[] v) : base(0x0C, v)
        {
        }

        public asn1UTF8string(string s) : base(0x0C, Encoding.UTF8.GetBytes(s))
        {
        }
    }

    /// <summary>
    /// BMPString: UTF-16, big-endian.
    /// </summary>
    public class asn1BMPString : asn1
    {
        public asn1BMPString(string s) : base(0x1E, Encoding.BigEndianUnicode.GetBytes(s))
        {
        }
    }

    /// <summary>
    /// IA5String: ASCII.
    /// </summary>
    public class asn1IA5String : asn1
    {
        public asn1IA5String(string s) : base(0x16, Encoding.ASCII.GetBytes(s))
        {
        }
    }

    /// <summary>
    /// UTCTime in its DER form YYMMDDHHMMSSZ, the time converted to UTC.
    /// </summary>
    public class asn1UTCTime : asn1
    {
        public asn1UTCTime(DateTime t) : base(0x17, Encoding.ASCII.GetBytes(t.ToUniversalTime().ToString("yyMMddHHmmss", CultureInfo.InvariantCulture) + "Z"))
        {
        }
    }
}
