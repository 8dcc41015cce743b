/*
 * Splits a byte array into 16-byte rows for a hex-dump display. Both constructors store the data
 * and call FillRows at once, so Rows is ready after construction. FillRows is private and only
 * called there, so assigning MyData later leaves Rows unchanged. Each row gets an 8-digit hex
 * address, one two-digit uppercase hex string per column, and a text form of its bytes produced
 * through SBConvert. Null data yields an empty Rows list.
 */
using libSmartCard.Utility;
using System.Collections.Generic;

namespace CardManager.Classes
{
    public class HexView
    {
        public string Name { get; set; }
        public byte[] MyData { get; set; }
        public List<HexViewRow> Rows { get; set; }

        public HexView(byte[] bData)
        {
            MyData = bData;
            Rows = new List<HexViewRow>();

            FillRows();
        }

        public HexView(string name, byte[] bData)
        {
            Name = name;
            MyData = bData;
            Rows = new List<HexViewRow>();

            FillRows();
        }

        void FillRows()
        {
            Rows.Clear();
            // Null data leaves Rows empty instead of failing on MyData.Length.
            if (MyData == null)
                return;
            // One row is built per 16 bytes, and a final partial row is still added, so 20 bytes
            // give two rows.
            for(int i=0;i<MyData.Length;i+=16)
            {
                HexViewRow row = new HexViewRow();
                // The address is the row index in hex with a trailing 0, which equals the index
                // times 16. The third row gives "20", padded to "00000020"; row 16 gives "100".
                string s = Rows.Count.ToString("X") + "0";
                while (s.Length < 8) s = "0" + s;
                string s0 = "";
                string s1= "";
                string s2= "";
                string s3= "";
                string s4= "";
                string s5= "";
                string s6= "";
                string s7= "";
                string s8= "";
                string s9= "";
                string sA= "";
                string sB= "";
                string sC= "";
                string sD= "";
                string sE= "";
                string sF= "";
                // k tracks the absolute byte index, and each test checks it before incrementing,
                // so columns past the end stay empty. With 20 bytes, the row starting at 16 fills
                // only s0 to s3.
                int k = i;
                if (MyData.Length > k++)
                    s0 = MyData[i].ToString("X2");
                if (MyData.Length > k++)
                    s1 = MyData[i+1].ToString("X2");
                if (MyData.Length > k++)
                    s2 = MyData[i+2].ToString("X2");
                if (MyData.Length > k++)
                    s3 = MyData[i+3].ToString("X2");
                if (MyData.Length > k++)
                    s4 = MyData[i+4].ToString("X2");
                if (MyData.Length > k++)
                    s5 = MyData[i+5].ToString("X2");
                if (MyData.Length > k++)
                    s6 = MyData[i+6].ToString("X2");
                if (MyData.Length > k++)
                    s7 = MyData[i+7].ToString("X2");
                if (MyData.Length > k++)
                    s8 = MyData[i+8].ToString("X2");
                if (MyData.Length > k++)
                    s9 = MyData[i+9].ToString("X2");
                if (MyData.Length > k++)
                    sA = MyData[i+10].ToString("X2");
                if (MyData.Length > k++)
                    sB = MyData[i+11].ToString("X2");
                if (MyData.Length > k++)
                    sC = MyData[i+12].ToString("X2");
                if (MyData.Length > k++)
                    sD = MyData[i+13].ToString("X2");
                if (MyData.Length > k++)
                    sE = MyData[i+14].ToString("X2");
                if (MyData.Length > k++)
                    sF = MyData[i+15].ToString("X2");

                // Only bytes that exist are joined, so a partial row's Dump covers just its real
                // bytes. The joined hex is parsed back to bytes for SBConvert.HexValuesToString.
                string dump = s0 + s1 + s2 + s3 + s4 + s5 + s6 + s7 + s8 + s9 + sA + sB + sC + sD + sE + sF;
                dump = libSmartCard.SBConvert.HexValuesToString(libSmartCard.SBConvert.HexStringToByte(dump));
                row.Address = s;
                row.C0 = s0;
                row.C1 = s1;
                row.C2 = s2;
                row.C3 = s3;
                row.C4 = s4;
                row.C5 = s5;
                row.C6 = s6;
                row.C7 = s7;
                row.C8 = s8;
                row.C9 = s9;
                row.CA = sA;
                row.CB = sB;
                row.CC = sC;
                row.CD = sD;
                row.CE = sE;
                row.CF = sF;
                row.Dump = dump;

                Rows.Add(row);
            }
        }

    }
}
