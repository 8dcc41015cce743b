// Virtual TCOS card (stand-in for the card device, see Program.cs): READ, UPDATE, APPEND, SEARCH and ERASE RECORD.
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
        /// The record EF of a record command: SFI in P2 bits 8-4, 0 = the current EF; its access rules allow the command.
        /// </summary>
        CardFile RecordEf(Apdu apdu)
        {
            CardFile ef = Ef(apdu.P2 >> 3);
            if (ef.IsTransparent)
                throw new CardException(0x6981);
            Access(ef, apdu.Ins);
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
            return Sw(0x9000, ef.Records[RecordIndex(ef, apdu)]);
        }

        [Ins(0xDC)]
        byte[] UpdateRecord(Apdu apdu)
        {
            CardFile ef = RecordEf(apdu);
            ef.Records[RecordIndex(ef, apdu)] = apdu.Data;
            return Sw(0x9000);
        }

        [Ins(0xE2)]
        byte[] AppendRecord(Apdu apdu)
        {
            CardFile ef = RecordEf(apdu);
            if (apdu.P1 != 0 || (apdu.P2 & 0x07) != 0)
                throw new CardException(0x6A86);
            ef.Records.Add(apdu.Data);
            return Sw(0x9000);
        }

        /// <summary>
        /// SEARCH RECORD, P1 the first record (00 = 1), P2 bits 3-1 = 100: the numbers of the records from there on that
        /// contain the data, one byte each; no data when none does.
        /// </summary>
        [Ins(0xA2)]
        byte[] SearchRecord(Apdu apdu)
        {
            CardFile ef = RecordEf(apdu);
            if ((apdu.P2 & 0x07) != 0x04 || apdu.Data.Length == 0)
                throw new CardException(0x6A86);
            byte[] found = Enumerable.Range(Math.Max((int)apdu.P1, 1), Math.Max(ef.Records.Count - Math.Max((int)apdu.P1, 1) + 1, 0))
                .Where(n => Contains(ef.Records[n - 1], apdu.Data)).Select(n => (byte)n).ToArray();
            return Sw(0x9000, found);
        }

        static bool Contains(byte[] record, byte[] pattern)
        {
            return Enumerable.Range(0, Math.Max(record.Length - pattern.Length + 1, 0)).Any(i => record.Skip(i).Take(pattern.Length).SequenceEqual(pattern));
        }

        /// <summary>
        /// ERASE RECORD: P2 bits 3-1 = 100 empties record P1, 101 removes the records from P1 to the last.
        /// </summary>
        [Ins(0x0C)]
        byte[] EraseRecord(Apdu apdu)
        {
            CardFile ef = RecordEf(apdu);
            if ((apdu.P2 & 0x07) == 0x05 && apdu.P1 != 0)
                ef.Records.RemoveRange(Math.Min(apdu.P1 - 1, ef.Records.Count), Math.Max(ef.Records.Count - apdu.P1 + 1, 0));
            else
                ef.Records[RecordIndex(ef, apdu)] = new byte[0];
            return Sw(0x9000);
        }
    }
}
