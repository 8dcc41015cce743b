// Virtual TCOS card (stand-in for the card device, see Program.cs): the file tree, its access rules and the file
// commands: SELECT, the directory listing, READ/UPDATE BINARY, RESIZE, CREATE, DELETE and ACTIVATE FILE.
// Data file lines:
//   df <path> [aid=<hex>] [acl=<hex>]                           a DF; the first one, 3F00, is the MF
//   ef <path> [data=<hex>] [size=<n>] [fd=<hex>] [sfi=<n>] [read=<pin ref>] [update=<pin ref>] [acl=<hex>]
//                                                               an EF: transparent (fd=01, the default) with its data,
//                                                               padded with zeros to size; or a record EF (other fd)
// Access rules: acl= is the value of the FCP's security attribute template AB: access mode objects 84 01 <INS>, then
// the security condition for them: 90 00 always, 97 00 never, A4 06 83 01 <PIN ref> 95 01 08 that PIN verified.
// A command that no 84 names is refused (6982). read=/update= stand for such rules: the reading commands (B0 B2 A2)
// need that PIN, the writing ones (D6 DC E2 0C D4) the update PIN, the others are free. A file without rules
// allows everything; a file in its initialisation state (LCS 03) too.
// The directory listing is this card's own command: 00 AA P1 00 Le, P1 01 the DFs, 02 the EFs of the current DF;
// the answer is their FIDs, two bytes each, in the order of the tree.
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
        public byte Lcs = 0x05;
        public byte[] Aid;
        public byte[] Acl;
        public byte[] Data;
        public List<byte[]> Records = new List<byte[]>();
        public int Size, RecordLength;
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
            df.Acl = line.Hex("acl");
        }

        [Line("ef")]
        void LoadEf(DataLine line)
        {
            CardFile ef = Add(line.Path, Convert.ToByte(line.Get("fd", "01"), 16));
            byte[] data = line.Hex("data") ?? new byte[0];
            ef.Data = new byte[int.Parse(line.Get("size", data.Length.ToString()))];
            data.CopyTo(ef.Data, 0);
            ef.Sfi = byte.Parse(line.Get("sfi", "0"));
            ef.Acl = line.Hex("acl");
            string read = line.Get("read"), update = line.Get("update");
            if (ef.Acl == null && (read != null || update != null))
                ef.Acl = Rule(read, 0xB0, 0xB2, 0xA2).Concat(Rule(update, 0xD6, 0xDC, 0xE2, 0x0C, 0xD4)).Concat(Rule(null, 0xE4, 0x44)).ToArray();
        }

        /// <summary>
        /// Access rule objects: 84 01 INS for each instruction, then the condition (PIN pin verified, or always).
        /// </summary>
        static IEnumerable<byte> Rule(string pin, params byte[] instructions)
        {
            return instructions.SelectMany(ins => new byte[] { 0x84, 0x01, ins })
                .Concat(pin == null ? new byte[] { 0x90, 0x00 } : new byte[] { 0xA4, 0x06, 0x83, 0x01, Convert.ToByte(pin, 16), 0x95, 0x01, 0x08 });
        }

        /// <summary>
        /// Throws 6982 unless the file's access rules allow the instruction (see the top of this file).
        /// </summary>
        void Access(CardFile file, byte ins)
        {
            if (file.Acl == null || file.Lcs < 0x04)
                return;
            List<byte> modes = new List<byte>();
            foreach ((byte tag, byte[] value) in Objects(file.Acl))
            {
                if (tag == 0x84)
                {
                    modes.AddRange(value);
                    continue;
                }
                if (modes.Contains(ins))
                {
                    if (tag == 0x90)
                        return;
                    byte[] pin = Objects(value).FirstOrDefault(o => o.Item1 == 0x83).Item2;
                    if (tag == 0xA4 && pin != null)
                    {
                        CheckAccess(file, pin[0].ToString("X2"));
                        return;
                    }
                    break;
                }
                modes.Clear();
            }
            throw new CardException(0x6982);
        }

        /// <summary>
        /// The data objects one after the other: one-byte tags, lengths of one byte or 81 xx.
        /// </summary>
        static IEnumerable<(byte, byte[])> Objects(byte[] data)
        {
            for (int i = 0; i + 1 < data.Length;)
            {
                byte tag = data[i];
                int length = data[i + 1], start = i + 2;
                if (length == 0x81)
                    length = data[start++];
                yield return (tag, data.Skip(start).Take(length).ToArray());
                i = start + length;
            }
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
            Current(file);
            return Sw(0x9000, apdu.P2 == 0x0C ? null : Fcp(file));
        }

        void Current(CardFile file)
        {
            CurrentDf = file.IsDf ? file : file.Parent;
            CurrentEf = file.IsDf ? null : file;
        }

        /// <summary>
        /// FCP template 62: 80 size (EFs: the data bytes; a record EF its size from CREATE FILE, else its records' bytes),
        /// 82 file descriptor (record EFs: descriptor, data coding byte 41, longest record (2 bytes), number of records),
        /// 83 FID, 84 DF name, 88 SFI, 8A life cycle status, AB access rules.
        /// </summary>
        static byte[] Fcp(CardFile f)
        {
            List<byte> fcp = new List<byte>();
            if (!f.IsDf)
            {
                int size = f.IsTransparent ? f.Data.Length : f.Size > 0 ? f.Size : f.Records.Sum(r => r.Length);
                fcp.AddRange(new byte[] { 0x80, 0x02, (byte)(size >> 8), (byte)size });
            }
            if (f.IsDf || f.IsTransparent)
                fcp.AddRange(new byte[] { 0x82, 0x01, f.Fd });
            else
            {
                int length = f.Records.Select(r => r.Length).Append(f.RecordLength).Max();
                fcp.AddRange(new byte[] { 0x82, 0x05, f.Fd, 0x41, (byte)(length >> 8), (byte)length, (byte)f.Records.Count });
            }
            fcp.AddRange(new byte[] { 0x83, 0x02, (byte)(f.Fid >> 8), (byte)f.Fid });
            if (f.Aid != null)
                fcp.AddRange(Tlv(0x84, f.Aid));
            if (f.Sfi != 0)
                fcp.AddRange(new byte[] { 0x88, 0x01, (byte)(f.Sfi << 3) });
            fcp.AddRange(new byte[] { 0x8A, 0x01, f.Lcs });
            if (f.Acl != null)
                fcp.AddRange(Tlv(0xAB, f.Acl));
            return Tlv(0x62, fcp.ToArray());
        }

        /// <summary>
        /// The directory listing (see the top of this file).
        /// </summary>
        [Ins(0xAA)]
        byte[] List(Apdu apdu)
        {
            if (apdu.P1 != 0x01 && apdu.P1 != 0x02)
                throw new CardException(0x6A86);
            return Sw(0x9000, CurrentDf.Children.Where(f => f.IsDf == (apdu.P1 == 0x01)).SelectMany(f => new[] { (byte)(f.Fid >> 8), (byte)f.Fid }).ToArray());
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
            Access(ef, apdu.Ins);
            if (offset > ef.Data.Length)
                throw new CardException(0x6B00);
            return ef;
        }

        [Ins(0xB0)]
        byte[] ReadBinary(Apdu apdu)
        {
            CardFile ef = Transparent(apdu, out int offset);
            byte[] data = ef.Data.Skip(offset).Take(apdu.Ne).ToArray();
            return Sw(data.Length < apdu.Ne ? (ushort)0x6282 : (ushort)0x9000, data);
        }

        [Ins(0xD6)]
        byte[] UpdateBinary(Apdu apdu)
        {
            CardFile ef = Transparent(apdu, out int offset);
            if (offset + apdu.Data.Length > ef.Data.Length)
                throw new CardException(0x6A84);
            apdu.Data.CopyTo(ef.Data, offset);
            return Sw(0x9000);
        }

        /// <summary>
        /// The file that DELETE, ACTIVATE and RESIZE address: the one of the current DF with the FID in data (83 of a
        /// template for RESIZE), else the current EF, else the current DF.
        /// </summary>
        CardFile Target(byte[] fid)
        {
            if (fid == null || fid.Length == 0)
                return CurrentEf ?? CurrentDf;
            return CurrentDf.Children.FirstOrDefault(f => f.Fid == Fids(fid)[0]) ?? throw new CardException(0x6A82);
        }

        /// <summary>
        /// CREATE FILE 00 E0 00 00 with an FCP template 62 (82 descriptor [coding, record length, number of records],
        /// 83 FID, 80/81 size, 84 DF name, 88 SFI, 8A LCS, AB access rules): a new file in the current DF, then selected.
        /// </summary>
        [Ins(0xE0)]
        byte[] CreateFile(Apdu apdu)
        {
            Access(CurrentDf, 0xE0);
            IReadOnlyDictionary<byte, byte[]> fcp = Template(apdu.Data);
            if (!fcp.TryGetValue(0x82, out byte[] fd) || !fcp.TryGetValue(0x83, out byte[] fid) || fid.Length != 2)
                throw new CardException(0x6A80);
            CardFile file = new CardFile { Fid = Fids(fid)[0], Fd = fd[0], Parent = CurrentDf, Aid = fcp.GetValueOrDefault((byte)0x84),
                Acl = fcp.GetValueOrDefault((byte)0xAB) };
            if (CurrentDf.Children.Any(f => f.Fid == file.Fid))
                throw new CardException(0x6A89);
            byte[] size = fcp.GetValueOrDefault((byte)0x80) ?? fcp.GetValueOrDefault((byte)0x81) ?? new byte[0];
            file.Size = size.Aggregate(0, (n, b) => n << 8 | b);
            file.Data = new byte[file.IsTransparent ? file.Size : 0];
            file.RecordLength = fd.Length >= 4 ? fd[2] << 8 | fd[3] : 0;
            if (fcp.TryGetValue(0x88, out byte[] sfi) && sfi.Length == 1)
                file.Sfi = (byte)(sfi[0] >> 3);
            if (fcp.TryGetValue(0x8A, out byte[] lcs) && lcs.Length == 1)
                file.Lcs = lcs[0];
            CurrentDf.Children.Add(file);
            Current(file);
            return Sw(0x9000);
        }

        static IReadOnlyDictionary<byte, byte[]> Template(byte[] data)
        {
            (byte tag, byte[] value) = Objects(data).FirstOrDefault();
            if (tag != 0x62)
                throw new CardException(0x6A80);
            return Objects(value).GroupBy(o => o.Item1).ToDictionary(g => g.Key, g => g.First().Item2);
        }

        /// <summary>
        /// DELETE FILE 00 E4 00 00 [FID]: the file (see Target) with all that it holds; not the MF.
        /// </summary>
        [Ins(0xE4)]
        byte[] DeleteFile(Apdu apdu)
        {
            CardFile file = Target(apdu.Data);
            if (file == Mf)
                throw new CardException(0x6985);
            Access(file, 0xE4);
            file.Parent.Children.Remove(file);
            if (Tree(file).Contains(CurrentDf))
                Current(file.Parent);
            else if (file == CurrentEf)
                CurrentEf = null;
            return Sw(0x9000);
        }

        /// <summary>
        /// ACTIVATE FILE 00 44 00 00 [FID]: the file (see Target) goes to the operational state (LCS 05).
        /// </summary>
        [Ins(0x44)]
        byte[] ActivateFile(Apdu apdu)
        {
            CardFile file = Target(apdu.Data);
            Access(file, 0x44);
            file.Lcs = 0x05;
            return Sw(0x9000);
        }

        /// <summary>
        /// RESIZE FILE 00 D4 00 00 62 { 80 size [83 FID] }: a transparent EF (see Target) gets the new size, cut or padded
        /// with zeros, and is selected.
        /// </summary>
        [Ins(0xD4)]
        byte[] ResizeFile(Apdu apdu)
        {
            IReadOnlyDictionary<byte, byte[]> fcp = Template(apdu.Data);
            CardFile file = Target(fcp.GetValueOrDefault((byte)0x83));
            if (!file.IsTransparent || !fcp.TryGetValue(0x80, out byte[] size))
                throw new CardException(0x6A80);
            Access(file, 0xD4);
            Array.Resize(ref file.Data, size.Aggregate(0, (n, b) => n << 8 | b));
            Current(file);
            return Sw(0x9000);
        }
    }
}
