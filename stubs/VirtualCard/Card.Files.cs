// Virtual TCOS card (stand-in for the card device, see Program.cs): the file tree, SELECT, READ BINARY, UPDATE BINARY.
// Data file lines:
//   df <path> [aid=<hex>]                                       a DF; the first one, 3F00, is the MF
//   ef <path> [data=<hex>] [size=<n>] [fd=<hex>] [sfi=<n>] [read=<pin ref>] [update=<pin ref>]
//                                                               an EF: transparent (fd=01, the default) with its data,
//                                                               padded with zeros to size; or a record EF (other fd)
using System;
using System.Collections.Generic;
using System.Linq;

namespace VirtualCard
{
    class CardFile
    {
        public ushort Fid;
        public byte Fd;
        public byte Sfi;
        public byte[] Aid;
        public byte[] Data;
        public List<byte[]> Records = new List<byte[]>();
        public string Read, Update;
        public CardFile Parent;
        public List<CardFile> Children = new List<CardFile>();

        public bool IsDf => Fd == 0x38;
        public bool IsTransparent => !IsDf && (Fd & 0x07) == 0x01;
    }

    partial class Card
    {
        CardFile Mf, CurrentDf, CurrentEf;

        [Line("df")]
        void LoadDf(DataLine line)
        {
            CardFile df = Add(line.Path, 0x38);
            df.Aid = line.Hex("aid");
        }

        [Line("ef")]
        void LoadEf(DataLine line)
        {
            CardFile ef = Add(line.Path, Convert.ToByte(line.Get("fd", "01"), 16));
            byte[] data = line.Hex("data") ?? new byte[0];
            ef.Data = new byte[int.Parse(line.Get("size", data.Length.ToString()))];
            data.CopyTo(ef.Data, 0);
            ef.Sfi = byte.Parse(line.Get("sfi", "0"));
            ef.Read = line.Get("read");
            ef.Update = line.Get("update");
        }

        CardFile Add(string path, byte fd)
        {
            int slash = path.LastIndexOf('/');
            CardFile file = new CardFile { Fid = Convert.ToUInt16(path.Substring(slash + 1), 16), Fd = fd };
            if (Mf == null)
                return Mf = file;
            file.Parent = At(path.Substring(0, slash));
            file.Parent.Children.Add(file);
            return file;
        }

        /// <summary>
        /// The file at a data file path (3F00/5015/...).
        /// </summary>
        CardFile At(string path)
        {
            return Walk(Mf, path.Split('/').Skip(1).Select(s => Convert.ToUInt16(s, 16)));
        }

        /// <summary>
        /// The file at the end of a path of FIDs from a DF (6A82 when there is none).
        /// </summary>
        static CardFile Walk(CardFile from, IEnumerable<ushort> fids)
        {
            foreach (ushort fid in fids)
            {
                from = from.Children.FirstOrDefault(c => c.Fid == fid) ?? throw new CardException(0x6A82);
            }
            return from;
        }

        static ushort[] Fids(byte[] data)
        {
            if (data.Length % 2 != 0)
                throw new CardException(0x6700);
            return Enumerable.Range(0, data.Length / 2).Select(i => (ushort)(data[2 * i] << 8 | data[2 * i + 1])).ToArray();
        }

        static IEnumerable<CardFile> Tree(CardFile df)
        {
            return new[] { df }.Concat(df.Children.SelectMany(Tree));
        }

        /// <summary>
        /// SELECT: P1 00 FID (MF, or a file of the current DF, its parent or the parent's files), 01 DF, 02 EF,
        /// 03 parent DF, 04 DF name (AID), 08 path from the MF, 09 path from the current DF.
        /// P2 00 or 04 answers with the FCP, 0C without data.
        /// </summary>
        [Ins(0xA4)]
        byte[] Select(Apdu apdu)
        {
            if (apdu.P2 != 0x00 && apdu.P2 != 0x04 && apdu.P2 != 0x0C)
                throw new CardException(0x6A86);
            ushort[] fids = apdu.P1 == 0x04 ? null : Fids(apdu.Data);
            CardFile file;
            switch (apdu.P1)
            {
                case 0x00:
                    if (fids.Length == 0 || fids[0] == Mf.Fid)
                        file = Mf;
                    else
                        file = CurrentDf.Children.Concat(new[] { CurrentDf.Parent }).Concat(CurrentDf.Parent?.Children ?? new List<CardFile>())
                            .FirstOrDefault(f => f != null && f.Fid == fids[0]);
                    break;
                case 0x01:
                    file = CurrentDf.Children.FirstOrDefault(f => f.IsDf && f.Fid == fids[0]);
                    break;
                case 0x02:
                    file = CurrentDf.Children.FirstOrDefault(f => !f.IsDf && f.Fid == fids[0]);
                    break;
                case 0x03:
                    file = CurrentDf.Parent;
                    break;
                case 0x04:
                    file = Tree(Mf).FirstOrDefault(f => f.Aid != null && f.Aid.SequenceEqual(apdu.Data));
                    break;
                case 0x08:
                    file = Walk(Mf, fids);
                    break;
                case 0x09:
                    file = Walk(CurrentDf, fids);
                    break;
                default:
                    throw new CardException(0x6A86);
            }
            if (file == null)
                throw new CardException(0x6A82);
            CurrentDf = file.IsDf ? file : file.Parent;
            CurrentEf = file.IsDf ? null : file;
            return Sw(0x9000, apdu.P2 == 0x0C ? null : Fcp(file));
        }

        /// <summary>
        /// FCP template 62: size (EFs), file descriptor, FID, DF name, life cycle status "operational, activated".
        /// </summary>
        static byte[] Fcp(CardFile f)
        {
            List<byte> fcp = new List<byte>();
            if (!f.IsDf)
            {
                int size = f.IsTransparent ? f.Data.Length : f.Records.Sum(r => r.Length);
                fcp.AddRange(new byte[] { 0x80, 0x02, (byte)(size >> 8), (byte)size });
            }
            fcp.AddRange(new byte[] { 0x82, 0x01, f.Fd, 0x83, 0x02, (byte)(f.Fid >> 8), (byte)f.Fid });
            if (f.Aid != null)
                fcp.AddRange(new byte[] { 0x84, (byte)f.Aid.Length }.Concat(f.Aid));
            fcp.AddRange(new byte[] { 0x8A, 0x01, 0x05 });
            return new byte[] { 0x62, (byte)fcp.Count }.Concat(fcp).ToArray();
        }

        /// <summary>
        /// The EF a command addresses: by SFI (which then becomes the current EF), else the current EF (6986 when none).
        /// </summary>
        CardFile Ef(int sfi)
        {
            if (sfi != 0)
                CurrentEf = CurrentDf.Children.FirstOrDefault(f => !f.IsDf && f.Sfi == sfi) ?? throw new CardException(0x6A82);
            return CurrentEf ?? throw new CardException(0x6986);
        }

        /// <summary>
        /// READ BINARY / UPDATE BINARY: P1 bit 8 set = SFI in P1, offset in P2; else a 15-bit offset in P1 P2.
        /// </summary>
        CardFile Transparent(Apdu apdu, out int offset)
        {
            bool bySfi = (apdu.P1 & 0x80) != 0;
            CardFile ef = Ef(bySfi ? apdu.P1 & 0x1F : 0);
            offset = bySfi ? apdu.P2 : (apdu.P1 << 8 | apdu.P2);
            if (!ef.IsTransparent)
                throw new CardException(0x6981);
            if (offset > ef.Data.Length)
                throw new CardException(0x6B00);
            return ef;
        }

        [Ins(0xB0)]
        byte[] ReadBinary(Apdu apdu)
        {
            CardFile ef = Transparent(apdu, out int offset);
            CheckAccess(ef, ef.Read);
            byte[] data = ef.Data.Skip(offset).Take(apdu.Ne).ToArray();
            return Sw(data.Length < apdu.Ne ? (ushort)0x6282 : (ushort)0x9000, data);
        }

        [Ins(0xD6)]
        byte[] UpdateBinary(Apdu apdu)
        {
            CardFile ef = Transparent(apdu, out int offset);
            CheckAccess(ef, ef.Update);
            if (offset + apdu.Data.Length > ef.Data.Length)
                throw new CardException(0x6A84);
            apdu.Data.CopyTo(ef.Data, offset);
            return Sw(0x9000);
        }
    }
}
