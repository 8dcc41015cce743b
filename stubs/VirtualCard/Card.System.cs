// Virtual TCOS card (stand-in for the card device, see Program.cs): the system data object that identifies the card.
// Data file lines:
//   system 3F00 type=<text> chip=<text> version=<major><minor, one hex byte each> memory=<bytes>
//                                   card type and chip name ('_' stands for a space), operating system version, EEPROM size
// GET DATA 00 CA BF 20 answers BF20 { 80 type, 81 chip, 82 major minor, 83 free bytes (4), 84 total bytes (4) };
// the free bytes are the total less the bytes of all files.
using System;
using System.Linq;
using System.Text;

namespace VirtualCard
{
    partial class Card
    {
        string cardType, chipType;
        byte[] osVersion;
        int memorySize;

        [Line("system")]
        void LoadSystem(DataLine line)
        {
            cardType = line.Get("type").Replace('_', ' ');
            chipType = line.Get("chip").Replace('_', ' ');
            osVersion = line.Hex("version");
            memorySize = int.Parse(line.Get("memory"));
        }

        [Ins(0xCA)]
        byte[] GetData(Apdu apdu)
        {
            if (apdu.P1 != 0xBF || apdu.P2 != 0x20 || cardType == null)
                throw new CardException(0x6A88);
            int used = Tree(Mf).Sum(f => (f.Data?.Length ?? 0) + f.Records.Sum(r => r.Length));
            byte[] value = Tlv(0x80, Encoding.ASCII.GetBytes(cardType))
                .Concat(Tlv(0x81, Encoding.ASCII.GetBytes(chipType)))
                .Concat(Tlv(0x82, osVersion))
                .Concat(Tlv(0x83, Int(memorySize - used)))
                .Concat(Tlv(0x84, Int(memorySize))).ToArray();
            return Sw(0x9000, new byte[] { 0xBF, 0x20, (byte)value.Length }.Concat(value).ToArray());
        }

        static byte[] Tlv(byte tag, byte[] value) => new[] { tag, (byte)value.Length }.Concat(value).ToArray();

        static byte[] Int(int n) => new[] { (byte)(n >> 24), (byte)(n >> 16), (byte)(n >> 8), (byte)n };
    }
}
