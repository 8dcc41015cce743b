/*
 * One display row of a hex dump as filled by HexView. Address is the 8-digit hex offset, and C0 to
 * CF hold each byte's two-digit hex in column order, left empty past the data's end. Dump holds
 * the row's text rendering.
 */
namespace CardManager.Classes
{

    public class HexViewRow
    {
        public string Address { get; set; }
        public string C0 { get; set; }
        public string C1 { get; set; }
        public string C2 { get; set; }
        public string C3 { get; set; }
        public string C4 { get; set; }
        public string C5 { get; set; }
        public string C6 { get; set; }
        public string C7 { get; set; }
        public string C8 { get; set; }
        public string C9 { get; set; }
        public string CA { get; set; }
        public string CB { get; set; }
        public string CC { get; set; }
        public string CD { get; set; }
        public string CE { get; set; }
        public string CF { get; set; }

        public string Dump { get; set; }
    }
}
