// Virtual TCOS card (stand-in for the card device, see Program.cs): PINs, the security status and VERIFY.
// Data file lines:
//   pin <df path> ref=<hex> value=<hex> retries=<n>    a PIN of that DF with its reference (P2 of VERIFY) and retry counter
// An EF's read=<ref> / update=<ref> names the PIN that must be verified first; the PIN is looked up from the EF's DF
// up to the MF.
using System;
using System.Collections.Generic;
using System.Linq;

namespace VirtualCard
{
    class Pin
    {
        public byte[] Value;
        public int Retries, Left;
    }

    partial class Card
    {
        readonly Dictionary<(CardFile, byte), Pin> Pins = new Dictionary<(CardFile, byte), Pin>();
        readonly HashSet<Pin> Verified = new HashSet<Pin>();

        [Line("pin")]
        void LoadPin(DataLine line)
        {
            int retries = int.Parse(line.Get("retries"));
            CardFile df = At(line.Path);
            Pins[(df, Convert.ToByte(line.Get("ref"), 16))] = new Pin { Value = line.Hex("value"), Retries = retries, Left = retries };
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

        void CheckAccess(CardFile ef, string rule)
        {
            if (rule != null && !Verified.Contains(FindPin(ef.IsDf ? ef : ef.Parent, Convert.ToByte(rule, 16))))
                throw new CardException(0x6982);
        }

        /// <summary>
        /// VERIFY: with data, compares it with the PIN and counts a wrong one down (63Cx; 6983 when blocked);
        /// without data, answers the state: 9000 when verified, else 63Cx with the tries left.
        /// </summary>
        [Ins(0x20)]
        byte[] Verify(Apdu apdu)
        {
            if (apdu.P1 != 0x00)
                throw new CardException(0x6A86);
            Pin pin = FindPin(CurrentDf, apdu.P2);
            if (pin.Left == 0)
                return Sw(0x6983);
            if (apdu.Data.Length == 0)
                return Sw(Verified.Contains(pin) ? (ushort)0x9000 : (ushort)(0x63C0 | pin.Left));
            if (apdu.Data.SequenceEqual(pin.Value))
            {
                pin.Left = pin.Retries;
                Verified.Add(pin);
                return Sw(0x9000);
            }
            Verified.Remove(pin);
            pin.Left--;
            return Sw(pin.Left == 0 ? (ushort)0x6983 : (ushort)(0x63C0 | pin.Left));
        }
    }
}
