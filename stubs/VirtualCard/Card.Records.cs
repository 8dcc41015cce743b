// Virtual TCOS card (stand-in for the card device, see Program.cs): READ RECORD, UPDATE RECORD, APPEND RECORD.
// Data file lines:
//   record <path> <hex>     appends one record to the record EF at <path> (declared before with ef ... fd=<hex>)
using System;
using System.Linq;

namespace VirtualCard
{
    partial class Card
    {
        [Line("record")]
        void LoadRecord(DataLine line)
        {
            At(line.Path).Records.Add(Convert.FromHexString(line.Values[0]));
        }

        /// <summary>
        /// The record EF of a record command: SFI in P2 bits 8-4, 0 = the current EF.
        /// </summary>
        CardFile RecordEf(Apdu apdu)
        {
            CardFile ef = Ef(apdu.P2 >> 3);
            if (ef.IsTransparent)
                throw new CardException(0x6981);
            return ef;
        }

        /// <summary>
        /// The index of the record that P1 numbers (P2 bits 3-1 = 100: record number in P1).
        /// </summary>
        static int RecordIndex(CardFile ef, Apdu apdu)
        {
            if ((apdu.P2 & 0x07) != 0x04)
                throw new CardException(0x6A86);
            if (apdu.P1 == 0 || apdu.P1 > ef.Records.Count)
                throw new CardException(0x6A83);
            return apdu.P1 - 1;
        }

        [Ins(0xB2)]
        byte[] ReadRecord(Apdu apdu)
        {
            CardFile ef = RecordEf(apdu);
            CheckAccess(ef, ef.Read);
            return Sw(0x9000, ef.Records[RecordIndex(ef, apdu)]);
        }

        [Ins(0xDC)]
        byte[] UpdateRecord(Apdu apdu)
        {
            CardFile ef = RecordEf(apdu);
            CheckAccess(ef, ef.Update);
            ef.Records[RecordIndex(ef, apdu)] = apdu.Data;
            return Sw(0x9000);
        }

        [Ins(0xE2)]
        byte[] AppendRecord(Apdu apdu)
        {
            CardFile ef = RecordEf(apdu);
            CheckAccess(ef, ef.Update);
            if (apdu.P1 != 0 || (apdu.P2 & 0x07) != 0)
                throw new CardException(0x6A86);
            ef.Records.Add(apdu.Data);
            return Sw(0x9000);
        }
    }
}
