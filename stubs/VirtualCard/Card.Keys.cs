// Virtual TCOS card (stand-in for the card device, see Program.cs): the asymmetric keys of an application.
// A key is described by its record in the application's keyD file 5349: A0 { 83 01 key id, 81 02 private key FID,
// 89 03 algorithm (01 = RSA + size in bits, 02 = ECC + curve 0003 P-256 / 0004 brainpoolP256r1), 82 01 first private
// key record (0: the file's first record, or a transparent file), 84 02 public key FID, 85 01 public key record }.
// An RSA private key is the six records Q, P, InvQ, DQ, DP, exponent; an ECC private key is the scalar (a record, or the
// first bytes of a transparent file); a public key is 7F49 { 06 curve OID, 86 point } (ECC) or the records modulus,
// exponent / SEQUENCE { INTEGER n, INTEGER e } (RSA).
// Commands: MSE SET (22 41 B6|B8, 84 01 key id [80 01 algorithm]), PSO COMPUTE DIGITAL SIGNATURE (2A 9E 9A: raw RSA on
// the padded block, or ECDSA on a hash giving r||s) and DECIPHER (2A 80 86: raw RSA after the padding indicator),
// PUT DATA (DB 3F FF, 4D { 84 01 key id, 06 OID, 92 scalar }: an ECC private key), GENERATE ASYMMETRIC KEY PAIR
// (46 00 00, 84 01 key id: a new key at the key's places). Data longer than one command comes by command chaining.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Security.Cryptography;

namespace VirtualCard
{
    partial class Card
    {
        byte? securityKey;

        /// <summary>
        /// The keyD record of a key of the current application as (tag, value) pairs (6A88 when there is none).
        /// </summary>
        Dictionary<byte, byte[]> KeyD(byte keyId)
        {
            CardFile keyD = CurrentDf.Children.FirstOrDefault(f => f.Fid == 0x5349) ?? throw new CardException(0x6A88);
            return keyD.Records.Where(r => r.Length > 2 && r[0] == 0xA0).Select(r => Parse(r.Skip(2).ToArray()))
                .FirstOrDefault(o => o.TryGetValue(0x83, out byte[] id) && id[0] == keyId) ?? throw new CardException(0x6A88);
        }

        /// <summary>
        /// Data objects with one-byte tags and lengths, by tag.
        /// </summary>
        static Dictionary<byte, byte[]> Parse(byte[] data)
        {
            var objects = new Dictionary<byte, byte[]>();
            for (int i = 0; i + 1 < data.Length; i += 2 + data[i + 1])
                objects[data[i]] = data.Skip(i + 2).Take(data[i + 1]).ToArray();
            return objects;
        }

        CardFile KeyFile(Dictionary<byte, byte[]> keyD, byte tag)
        {
            return CurrentDf.Children.FirstOrDefault(f => !f.IsDf && f.Fid == (keyD[tag][0] << 8 | keyD[tag][1])) ?? throw new CardException(0x6A88);
        }

        /// <summary>
        /// The private key's data: count records from its first record, or a transparent file's bytes.
        /// </summary>
        byte[][] PrivateParts(Dictionary<byte, byte[]> keyD, int count)
        {
            CardFile file = KeyFile(keyD, 0x81);
            if (file.IsTransparent)
                return new[] { file.Data.Take(32).ToArray() };
            int first = Math.Max(keyD[0x82][0], (byte)1) - 1;
            if (file.Records.Count < first + count)
                throw new CardException(0x6A88);
            return file.Records.Skip(first).Take(count).ToArray();
        }

        static ECCurve Curve(Dictionary<byte, byte[]> keyD)
        {
            return keyD[0x89][2] == 0x04 ? ECCurve.NamedCurves.brainpoolP256r1 : ECCurve.NamedCurves.nistP256;
        }

        [Ins(0x22)]
        byte[] ManageSecurityEnvironment(Apdu apdu)
        {
            if (apdu.P1 != 0x41 || (apdu.P2 != 0xB6 && apdu.P2 != 0xB8) || apdu.Data.Length < 3 || apdu.Data[0] != 0x84)
                throw new CardException(0x6A80);
            KeyD(apdu.Data[2]);
            securityKey = apdu.Data[2];
            return Sw(0x9000);
        }

        [Ins(0x2A)]
        byte[] PerformSecurityOperation(Apdu apdu)
        {
            bool sign = apdu.P1 == 0x9E && apdu.P2 == 0x9A, decipher = apdu.P1 == 0x80 && apdu.P2 == 0x86;
            if (!sign && !decipher)
                throw new CardException(0x6A86);
            Dictionary<byte, byte[]> keyD = KeyD(securityKey ?? throw new CardException(0x6985));
            if (keyD[0x89][0] == 0x02)
            {
                using ECDsa ecdsa = ECDsa.Create(new ECParameters { Curve = Curve(keyD), D = PrivateParts(keyD, 1)[0] });
                return Sw(0x9000, ecdsa.SignHash(apdu.Data));
            }
            byte[][] crt = PrivateParts(keyD, 5).Select(p => p.SkipWhile(b => b == 0).ToArray()).ToArray();
            BigInteger Number(byte[] b) => new BigInteger(b, true, true);
            BigInteger q = Number(crt[0]), p = Number(crt[1]), invQ = Number(crt[2]), dq = Number(crt[3]), dp = Number(crt[4]);
            byte[] block = decipher ? apdu.Data.Skip(1).ToArray() : apdu.Data;
            BigInteger c = Number(block);
            int length = (int)((p * q).GetBitLength() + 7) / 8;
            if (block.Length != length || c >= p * q)
                throw new CardException(0x6A80);
            BigInteger m1 = BigInteger.ModPow(c, dp, p), m2 = BigInteger.ModPow(c, dq, q);
            BigInteger h = (invQ * (m1 - m2 + p)) % p;
            byte[] result = (m2 + h * q).ToByteArray(true, true);
            return Sw(0x9000, new byte[length - result.Length].Concat(result).ToArray());
        }

        [Ins(0xDB)]
        byte[] PutData(Apdu apdu)
        {
            if (apdu.P1 != 0x3F || apdu.P2 != 0xFF || apdu.Data.Length < 2 || apdu.Data[0] != 0x4D)
                throw new CardException(0x6A80);
            Dictionary<byte, byte[]> objects = Parse(apdu.Data.Skip(2).ToArray());
            Dictionary<byte, byte[]> keyD = KeyD(objects[0x84][0]);
            StorePrivate(keyD, new[] { objects[0x92] });
            return Sw(0x9000);
        }

        [Ins(0x46)]
        byte[] GenerateKeyPair(Apdu apdu)
        {
            if (apdu.Data.Length < 3 || apdu.Data[0] != 0x84)
                throw new CardException(0x6A80);
            Dictionary<byte, byte[]> keyD = KeyD(apdu.Data[2]);
            CardFile publicFile = KeyFile(keyD, 0x84);
            byte[][] publicParts;
            if (keyD[0x89][0] == 0x02)
            {
                using ECDsa ecdsa = ECDsa.Create(Curve(keyD));
                ECParameters key = ecdsa.ExportParameters(true);
                StorePrivate(keyD, new[] { key.D });
                byte[] oid = CryptoConfig.EncodeOID(Curve(keyD).Oid.Value);
                byte[] point = new byte[] { 0x04 }.Concat(key.Q.X).Concat(key.Q.Y).ToArray();
                byte[] inner = oid.Concat(new byte[] { 0x86, (byte)point.Length }).Concat(point).ToArray();
                publicParts = new[] { new byte[] { 0x7F, 0x49, (byte)inner.Length }.Concat(inner).ToArray() };
            }
            else
            {
                using RSA rsa = RSA.Create(keyD[0x89][1] << 8 | keyD[0x89][2]);
                RSAParameters key = rsa.ExportParameters(true);
                byte[] exponent = new byte[8 - key.Exponent.Length].Concat(key.Exponent).ToArray();
                StorePrivate(keyD, new[] { key.Q, key.P, key.InverseQ, key.DQ, key.DP, exponent });
                publicParts = new[] { key.Modulus, exponent };
            }
            int record = keyD.TryGetValue(0x85, out byte[] r) ? r[0] : 0;
            if (publicFile.IsTransparent)
                publicParts[0].CopyTo(publicFile.Data, 0);
            else
                for (int i = 0; i < publicParts.Length; i++)
                    SetRecord(publicFile, Math.Max(record, 1) + i, publicParts[i]);
            return Sw(0x9000);
        }

        void StorePrivate(Dictionary<byte, byte[]> keyD, byte[][] parts)
        {
            CardFile file = KeyFile(keyD, 0x81);
            if (file.IsTransparent)
            {
                Array.Clear(file.Data);
                parts[0].CopyTo(file.Data, 0);
                return;
            }
            for (int i = 0; i < parts.Length; i++)
                SetRecord(file, Math.Max(keyD[0x82][0], (byte)1) + i, parts[i]);
        }

        static void SetRecord(CardFile file, int number, byte[] data)
        {
            while (file.Records.Count < number)
                file.Records.Add(new byte[] { 0x00 });
            file.Records[number - 1] = data;
        }
    }
}
