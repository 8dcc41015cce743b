using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace CardManager.Classes
{
    public class CertHelper
    {

        /// <summary>
        /// Returns the bytes from iStart on, at most iCount of them. Example: length 10, iStart 8,
        /// iCount 5 gives 2 bytes. If iStart is at or past the end, the input array itself is
        /// returned, not a new one.
        /// </summary>
        public static byte[] GetLastBytes(byte[] bData, int iStart, int iCount)
        {
            if (bData.Length<=iStart)
            {
                return bData;
            }
            int iLength = iCount;
            if (iStart+iCount>bData.Length)
            {
                iLength = bData.Length- iStart;
            }
            byte[] bData2 = new byte[iLength];
            for (int i = 0; i < iLength; i++)
            {
                bData2[i] = bData[iStart+i];
            }
            return bData2;
        }

        public static bool EqualByteArray(byte[] first, byte[] second)
        {
            // Two null arrays count as equal; null against non-null does not.
            if (first == null)
            {
                if (second == null)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                if (second==null)
                {
                    return false;
                }
            }

            if (first.Length!=second.Length)
            {
                return false;
            }

            for (var i = 0; i < first.Length; i++)
            {
                if (first[i]!=second[i])
                {
                    return false;
                }
            }
            return true;
        }
        public static bool ContainsByteArray(byte[] container, byte[] Search)
        {
            if (container == null)
            {
                return false;
            }
            else
            {
                if (Search == null)
                {
                    return false;
                }
            }
             if (Search.Length>container.Length )
            {
                return false;
            }
            int iIndex = -1;
             // An empty Search matches at i = 0, so any non-null container contains it.
             for (int i = 0; i <= container.Length - Search.Length; i++)
            {
                iIndex = i;
                for (int j = 0; j < Search.Length; j++)
                {
                    if (container[i + j] != Search[j])
                    {
                        iIndex = -1;
                        break;
                    }
                }
                if (iIndex != -1)
                {
                    break;
                }

            }
             return (iIndex != -1);
        }
        public static string GetKeySpecString(int keyspec)
        {

            switch (keyspec)
            {
                case 0x01: return "AT_KEYEXCHANGE";
      
                case 0x02: return "AT_SIGNATURE";

                case 0x03: return "AT_ECDSA_P256";

                case 0x04: return "AT_ECDSA_P384";

                case 0x05: return "AT_ECDSA_P521";

                case 0x06: return "AT_ECDHE_P256";

                case 0x07: return "AT_ECDHE_P384";

                case 0x08: return "AT_ECDHE_P512";
                default:
                    // Any code outside 1 to 8, including the 0 from SetKeySpec, ends up here and
                    // still gives a readable string.
                    return "unknown KeySpec: " + keyspec.ToString();

            }

        }


        /// <summary>
        /// RSA is checked first, so IsRSA wins over any ECC size. Decrypt picks the exchange or
        /// ECDHE code, otherwise the signature or ECDSA code. Only ECC sizes 256, 384 and 521 are
        /// mapped; any other size returns 0.
        /// </summary>
        public static byte SetKeySpec(KeyInfo k)
        {

            if (k.IsRSA)
            {
                if (k.Decrypt)
                {
                    return 0x01; //AT_KEYEXCHANGE
                }
                else
                {
                    return 0x02; //AT_SIGNATURE
                }
            }

            if (k.KeysizeinBitsECC > 0)
            {
                if (k.KeysizeinBitsECC == 256)
                {
                    if (k.Decrypt)
                    {
                        return 0x06; //AT_ECDHE
                    }
                    else
                    {
                        return 0x03; //AT_ECDSA
                    }
                }
                if (k.KeysizeinBitsECC == 384)
                {
                    if (k.Decrypt)
                    {
                        return 0x07; //AT_ECDHE
                    }
                    else
                    {
                        return 0x04; //AT_ECDSA
                    }

                }
                if (k.KeysizeinBitsECC == 521)
                {
                    if (k.Decrypt)
                    {
                        return 0x08; //AT_ECDHE
                    }
                    else
                    {
                        return 0x05; //AT_ECDSA
                    }
                }
            }

            return 0x00; //unknown

        }

        public static ushort SetTcosSecretID(CertCache c)
        {
            ushort iSID = 0;
            // Checks run in this order, so an application name containing both "Ex" and "TC" gets
            // 0x600. Unmatched names return 0. Example: "Ex" with record byte 0x05 gives 0x605.
            if (c.K.Application.IndexOf("Ex") != -1)
            {
                iSID = 0x600; //Application-Code
                iSID |= c.K.CertificateRecordByte;
            }
            else
                if (c.K.Application.IndexOf("TC") != -1)
            {
                iSID = 0x900;  //Application-Code
                iSID |= c.K.CertificateRecordByte;
            }
            else
                    if (c.K.Application.IndexOf("Plus")!=-1)
            {
                iSID = 0x800; //Application-Code
                // Only the low byte of IdByte - 0x7f is kept. Example: IdByte 0x81 gives 0x02, so
                // the ID is 0x802.
                iSID |= (byte)(c.K.IdByte-0x7f);
            }
            return iSID;
        }

        public static bool GAKPEnabled()
        {
			return true;
        }

        public struct CertCache
        {
            public KeyInfo K;
            public X509Certificate2 Cert;
            public CertCache(KeyInfo k , X509Certificate2 cert)
            {
                K = k;
                Cert = cert;
                // A certificate lowers the key's rank by 1000. Without one, existing non-empty key
                // files lower it by 100, so pairs with a certificate end up far below pairs that
                // only have key files.
                if (Cert != null)
                {
                    // This changes Rank on the KeyInfo passed in, not on a copy held by this
                    // struct.
                    k.Rank -= 1000;
                }
                else
                {
                    if (k != null)
                    {
                        if ((k.PrivateFileThere || k.PublicFileThere) && (!k.KeyfileEmpty))
                        { 
                          k.Rank -= 100;
                        }
                    }
                }
            }
            public override bool Equals(Object obj)
            {
                return (this.GetHashCode() == obj.GetHashCode());
            }
            /// <summary>
            /// This reads through K, so it throws when K is null.
            /// </summary>
            public int Rank
            {
                get
                {
                    return K.Rank;
                }
            }
            public override int GetHashCode()
            {
                int hashCode = -1284898915;
                hashCode = hashCode * -1521134295 + base.GetHashCode();
                hashCode = hashCode * -1521134295 + EqualityComparer<KeyInfo>.Default.GetHashCode(K);
                hashCode = hashCode * -1521134295 + EqualityComparer<X509Certificate2>.Default.GetHashCode(Cert);
                return hashCode;
            }
        }
    }
}
