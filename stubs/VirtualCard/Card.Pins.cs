// Virtual TCOS card (stand-in for the card device, see Program.cs): PINs, challenge-response keys, the security status,
// VERIFY, CHANGE REFERENCE DATA, RESET RETRY COUNTER, GET CHALLENGE and EXTERNAL AUTHENTICATE.
// Data file lines:
//   pin <df path> ref=<hex> value=<hex> retries=<n> [null=yes] [reset=<ref>] [resetkey=<ref>]
//                          a PIN of that DF with its reference (P2 of VERIFY) and retry counter; null=yes: its value is
//                          the null (transport) PIN, which only CHANGE REFERENCE DATA accepts (to set the first PIN);
//                          reset= the PIN (PUK) and resetkey= the key that RESET RETRY COUNTER takes to unblock it
//   key <df path> ref=<hex> file=<path>
//                          a challenge-response key: an AES key, record 1 of the record EF at file=
// An EF's read=<ref> / update=<ref> names the PIN that must be verified, or the key that must be authenticated, first;
// the PIN or key is looked up from the EF's DF up to the MF.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;

namespace VirtualCard
{
    class Pin
    {
        public byte[] Value;
        public int Retries, Left;
        public bool Null;
        public string Reset, ResetKey;
        public CardFile KeyFile;
    }

    partial class Card
    {
        readonly Dictionary<(CardFile, byte), Pin> Pins = new Dictionary<(CardFile, byte), Pin>();
        readonly HashSet<Pin> Verified = new HashSet<Pin>();
        byte[] Challenge;

        [Line("pin")]
        void LoadPin(DataLine line)
        {
            int retries = int.Parse(line.Get("retries"));
            CardFile df = At(line.Path);
            Pins[(df, Convert.ToByte(line.Get("ref"), 16))] = new Pin
            {
                Value = line.Hex("value"), Retries = retries, Left = retries, Null = line.Get("null") == "yes",
                Reset = line.Get("reset"), ResetKey = line.Get("resetkey")
            };
        }

        [Line("key")]
        void LoadKey(DataLine line)
        {
            Pins[(At(line.Path), Convert.ToByte(line.Get("ref"), 16))] = new Pin { KeyFile = At(line.Get("file")) };
        }

        /// <summary>
        /// The PIN with this reference in the DF or, failing that, in the DFs above it (6A88 when there is none).
        /// </summary>
        Pin FindPin(CardFile df, byte reference)
        {
            for (; df != null; df = df.Parent)
            {
                if (Pins.TryGetValue((df, reference), out Pin pin))
                    return pin;
            }
            throw new CardException(0x6A88);
        }

        /// <summary>
        /// The PIN (key: false) or key (true) with this hex reference from the current DF up (6A88 when there is none).
        /// </summary>
        Pin Secret(string reference, bool key)
        {
            Pin pin = FindPin(CurrentDf, Convert.ToByte(reference ?? throw new CardException(0x6985), 16));
            return (pin.KeyFile != null) == key ? pin : throw new CardException(0x6A88);
        }

        void CheckAccess(CardFile ef, string rule)
        {
            if (rule != null && !Verified.Contains(FindPin(ef.IsDf ? ef : ef.Parent, Convert.ToByte(rule, 16))))
                throw new CardException(0x6982);
        }

        /// <summary>
        /// A wrong PIN: one try less (63Cx; 6983 when it was the last) and no longer verified.
        /// </summary>
        byte[] Wrong(Pin pin)
        {
            Verified.Remove(pin);
            pin.Left--;
            return Sw(pin.Left == 0 ? (ushort)0x6983 : (ushort)(0x63C0 | pin.Left));
        }

        /// <summary>
        /// Splits the data after the current value of a PIN: true when it starts with it; the rest is the new value
        /// (6700 when there is none).
        /// </summary>
        static bool Starts(Pin pin, byte[] data, out byte[] rest)
        {
            rest = data.Skip(pin.Value.Length).ToArray();
            if (rest.Length == 0)
                throw new CardException(0x6700);
            return data.Take(pin.Value.Length).SequenceEqual(pin.Value);
        }

        static void Set(Pin pin, byte[] value)
        {
            pin.Value = value;
            pin.Null = false;
            pin.Left = pin.Retries;
        }

        /// <summary>
        /// VERIFY: with data, compares it with the PIN and counts a wrong one down (63Cx; 6983 when blocked);
        /// without data, answers the state without using a try: 63Cx with the tries left, 6983 blocked.
        /// A null PIN answers 6984 to both.
        /// </summary>
        [Ins(0x20)]
        byte[] Verify(Apdu apdu)
        {
            if (apdu.P1 != 0x00)
                throw new CardException(0x6A86);
            Pin pin = Secret(apdu.P2.ToString("X2"), false);
            if (pin.Left == 0)
                return Sw(0x6983);
            if (pin.Null)
                return Sw(0x6984);
            if (apdu.Data.Length == 0)
                return Sw((ushort)(0x63C0 | pin.Left));
            if (apdu.Data.SequenceEqual(pin.Value))
            {
                pin.Left = pin.Retries;
                Verified.Add(pin);
                return Sw(0x9000);
            }
            return Wrong(pin);
        }

        /// <summary>
        /// CHANGE REFERENCE DATA (P1 00): the current PIN (or the null PIN), then the new one.
        /// </summary>
        [Ins(0x24)]
        byte[] ChangeReferenceData(Apdu apdu)
        {
            if (apdu.P1 != 0x00)
                throw new CardException(0x6A86);
            Pin pin = Secret(apdu.P2.ToString("X2"), false);
            if (pin.Left == 0)
                return Sw(0x6983);
            if (!Starts(pin, apdu.Data, out byte[] value))
                return Wrong(pin);
            Set(pin, value);
            return Sw(0x9000);
        }

        /// <summary>
        /// RESET RETRY COUNTER: P1 00 the reset PIN (PUK) and the new PIN, which a wrong PUK counts down on the PUK;
        /// P1 02 the new PIN alone, once the PIN's reset key is authenticated (6982 before). Either sets the new PIN and
        /// its full retry counter.
        /// </summary>
        [Ins(0x2C)]
        byte[] ResetRetryCounter(Apdu apdu)
        {
            Pin pin = Secret(apdu.P2.ToString("X2"), false);
            byte[] value = apdu.Data;
            if (apdu.P1 == 0x00)
            {
                Pin puk = Secret(pin.Reset, false);
                if (puk.Left == 0)
                    return Sw(0x6983);
                if (!Starts(puk, apdu.Data, out value))
                    return Wrong(puk);
                puk.Left = puk.Retries;
            }
            else if (apdu.P1 != 0x02)
                throw new CardException(0x6A86);
            else if (!Verified.Contains(Secret(pin.ResetKey, true)))
                throw new CardException(0x6982);
            if (value.Length == 0)
                throw new CardException(0x6700);
            Set(pin, value);
            return Sw(0x9000);
        }

        /// <summary>
        /// GET CHALLENGE: 16 random bytes (Le 10), which the next EXTERNAL AUTHENTICATE must encrypt.
        /// </summary>
        [Ins(0x84)]
        byte[] GetChallenge(Apdu apdu)
        {
            if (apdu.Ne != 16)
                throw new CardException(0x6700);
            Challenge = RandomNumberGenerator.GetBytes(apdu.Ne);
            return Sw(0x9000, Challenge);
        }

        /// <summary>
        /// EXTERNAL AUTHENTICATE (P2 the key): the challenge encrypted with the key (AES, ECB) authenticates the key
        /// (9000), anything else does not (6300). Without a challenge 6985; a challenge serves once.
        /// </summary>
        [Ins(0x82)]
        byte[] ExternalAuthenticate(Apdu apdu)
        {
            Pin key = Secret(apdu.P2.ToString("X2"), true);
            byte[] challenge = Challenge ?? throw new CardException(0x6985);
            Challenge = null;
            using Aes aes = Aes.Create();
            aes.Key = key.KeyFile.Records[0];
            if (!apdu.Data.SequenceEqual(aes.EncryptEcb(challenge, PaddingMode.None)))
            {
                Verified.Remove(key);
                return Sw(0x6300);
            }
            Verified.Add(key);
            return Sw(0x9000);
        }
    }
}
