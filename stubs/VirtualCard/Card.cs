// Virtual TCOS card (stand-in for the card device, see Program.cs): the card's state, the loading of its data file and
// the dispatch of command APDUs. The commands live in partial class files by area (Card.Files.cs, Card.Records.cs,
// Card.Pins.cs, ...): a method marked [Ins(0x..)] handles that instruction, and a method marked [Line("word")] loads
// the data file lines that start with that word. A new area is a new Card.<Area>.cs file; nothing here changes.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace VirtualCard
{
    /// <summary>
    /// Handles the command APDUs with this instruction byte. Signature: byte[] Name(Apdu apdu), returning data and SW.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    class InsAttribute : Attribute
    {
        public readonly byte Ins;
        public InsAttribute(byte ins) { Ins = ins; }
    }

    /// <summary>
    /// Loads the data file lines that start with this word. Signature: void Name(DataLine line).
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    class LineAttribute : Attribute
    {
        public readonly string Word;
        public LineAttribute(string word) { Word = word; }
    }

    /// <summary>
    /// Thrown by a command handler to answer with an error status word.
    /// </summary>
    class CardException : Exception
    {
        public readonly ushort Sw;
        public CardException(ushort sw) { Sw = sw; }
    }

    /// <summary>
    /// A command APDU (short lengths only). Ne is 0 without Le, 256 for Le = 00.
    /// </summary>
    class Apdu
    {
        public byte Cla, Ins, P1, P2;
        public byte[] Data = new byte[0];
        public int Ne;

        public Apdu(byte[] apdu)
        {
            if (apdu.Length < 4)
                throw new CardException(0x6700);
            Cla = apdu[0]; Ins = apdu[1]; P1 = apdu[2]; P2 = apdu[3];
            if (apdu.Length == 4)
                return;
            int lc = apdu.Length == 5 ? 0 : apdu[4];
            if (apdu.Length > 5 && (lc == 0 || apdu.Length > 6 + lc || apdu.Length < 5 + lc))
                throw new CardException(0x6700);
            Data = apdu.Skip(5).Take(lc).ToArray();
            if (apdu.Length == 5 || apdu.Length == 6 + lc)
                Ne = apdu[apdu.Length - 1] == 0 ? 256 : apdu[apdu.Length - 1];
        }
    }

    /// <summary>
    /// One line of the card data file: a word, a path (FIDs from the MF, e.g. 3F00/5015/4401), then values, some of them key=value.
    /// </summary>
    class DataLine
    {
        public readonly string Word, Path;
        public readonly string[] Values;

        public DataLine(string[] words)
        {
            Word = words[0];
            Path = words.Length > 1 ? words[1] : null;
            Values = words.Skip(2).ToArray();
        }

        /// <summary>
        /// The value of key=value, or def when the line has none.
        /// </summary>
        public string Get(string key, string def = null)
        {
            string v = Values.FirstOrDefault(s => s.StartsWith(key + "="));
            return v == null ? def : v.Substring(key.Length + 1);
        }

        public byte[] Hex(string key) => Get(key) == null ? null : Convert.FromHexString(Get(key));
    }

    partial class Card
    {
        static readonly Dictionary<byte, MethodInfo> Commands = Marked<InsAttribute>().ToDictionary(m => m.a.Ins, m => m.m);
        static readonly Dictionary<string, MethodInfo> Loaders = Marked<LineAttribute>().ToDictionary(m => m.a.Word, m => m.m);

        public byte[] Atr;
        readonly List<byte> chained = new List<byte>();

        public Card(string dataFile)
        {
            foreach (string text in File.ReadAllLines(dataFile))
            {
                string[] words = text.Split('#')[0].Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 0)
                    continue;
                if (!Loaders.TryGetValue(words[0], out MethodInfo loader))
                    throw new InvalidDataException(dataFile + ": unknown line: " + text);
                loader.Invoke(this, new object[] { new DataLine(words) });
            }
            Reset();
        }

        [Line("atr")]
        void LoadAtr(DataLine line) => Atr = Convert.FromHexString(line.Path);

        /// <summary>
        /// Power on, reset and power off: the card's volatile state starts anew.
        /// </summary>
        public void Reset()
        {
            CurrentDf = Mf;
            CurrentEf = null;
            Verified.Clear();
        }

        public byte[] Process(byte[] command)
        {
            try
            {
                Apdu apdu = new Apdu(command);
                if (apdu.Cla == 0x10)
                {
                    // Command chaining: the parts before the last are kept and put in front of the last one's data.
                    chained.AddRange(apdu.Data);
                    return Sw(0x9000);
                }
                if (apdu.Cla != 0x00)
                    return Sw(0x6E00);
                apdu.Data = chained.Concat(apdu.Data).ToArray();
                chained.Clear();
                if (!Commands.TryGetValue(apdu.Ins, out MethodInfo handler))
                    return Sw(0x6D00);
                return (byte[])handler.Invoke(this, new object[] { apdu });
            }
            catch (Exception e) when ((e.InnerException ?? e) is CardException c)
            {
                return Sw(c.Sw);
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                return Sw(0x6F00);
            }
        }

        /// <summary>
        /// A response: the data, then the status word.
        /// </summary>
        static byte[] Sw(ushort sw, byte[] data = null)
        {
            return (data ?? new byte[0]).Concat(new byte[] { (byte)(sw >> 8), (byte)sw }).ToArray();
        }

        static IEnumerable<(MethodInfo m, T a)> Marked<T>() where T : Attribute
        {
            return typeof(Card).GetMethods(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)
                .SelectMany(m => m.GetCustomAttributes<T>().Select(a => (m, a)));
        }
    }
}
