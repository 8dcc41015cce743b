/*
 * Supplies fixed smart-card command scripts as text. Each PKCS15-prefixed method returns one
 * string whose entries are joined by '|', and each entry is either a line starting with '#' or
 * 'send: <hex>, 9000'. The public array methods split one or two of those strings on '|' and
 * return the entries in script order, one array element per entry. No state is kept and no card is
 * contacted here; the entries are returned exactly as written.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using libASN1;
using libPCSC;
using libSmartCard;

namespace CardManager.Classes
{
    /// <summary>
    /// Has no fields; all members are static.
    /// </summary>
    public class PKCS15ScriptPartsTCOS3
    {
        public static string[] NullPinBrechen()
        {
            List<string> scriptParts = new List<string> { };
            // Split keeps empty elements, so a doubled or trailing '|' in a source string would
            // produce an empty script entry: "a|b" gives ["a", "b"], but "a|" gives ["a", ""].
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15NullPinBrechen().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }
        public static string[] Authentisieren()
        {
            List<string> scriptParts = new List<string> { };
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15Authentisieren().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }
        public static string[] ApplikationAnlegen()
        {
            List<string> scriptParts = new List<string> { };
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15ApplikationAnlegen().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }
        /// <summary>
        /// The two entries of PKCS15ApplikationLoeschen come first and the full
        /// PKCS15ApplikationAnlegen script follows in the same array. A caller running the array
        /// front to back runs them in that order; swapping the two AddRange calls would reverse it.
        /// </summary>
        public static string[] ApplikationAktualisieren()
        {
            List<string> scriptParts = new List<string> { };
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15ApplikationLoeschen().Split("|".ToCharArray()));
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15ApplikationAnlegen().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }
        public static string[] TranslateDF07DOLoeschen()
        {
            List<string> scriptParts = new List<string> { };
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15EF_TranslateDF07DOEintraegeLoeschen().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }
        public static string[] TranslateDF08DOLoeschen()
        {
            List<string> scriptParts = new List<string> { };
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15EF_TranslateDF08DOEintraegeLoeschen().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }
        public static string[] EFDIR()
        {
            List<string> scriptParts = new List<string> { };
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15EF_DIREintrag().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }
        /// <summary>
        /// Returns the four entries of the DF07 script followed by the four of the DF08 script; the
        /// two source strings differ only in the df07/df08 bytes.
        /// </summary>
        public static string[] TranslateDF()
        {
            List<string> scriptParts = new List<string> { };
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15EF_TranslateDODF07Eintraege().Split("|".ToCharArray()));
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15EF_TranslateDODF08Eintraege().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }
        public static string[] ApplikationLoeschen()
        {
            List<string> scriptParts = new List<string> { };
            scriptParts.AddRange(PKCS15ScriptPartsTCOS3.PKCS15ApplikationLoeschen().Split("|".ToCharArray()));
            return scriptParts.ToArray();
        }

        /// <summary>
        /// A single entry with no '|', so NullPinBrechen returns a one-element array.
        /// </summary>
        public static string PKCS15NullPinBrechen()
        {
            return "send: 002400000c000000000000313233343536, 9000";
        }
        public static string PKCS15Authentisieren()
        {
            return "send: 00a4000000, 9000|send: 0020000006313233343536, 9000";
        }
        public static string PKCS15ApplikationLoeschen()
        {
            return "send: 00a4080402df1500, 9000|send: 00e40000, 9000";
        }
        /// <summary>
        /// The create entry is written with spaces after its first bytes ('00 e0 00 00 ...'), and
        /// those spaces stay in the returned string.
        /// </summary>
        public static string PKCS15EF_TranslateDODF07Eintraege()
        {
            return "send: 00a4080402df0700, 9000|send: 00 e0 00 00 2D622B80020048820504410048018302544F8502030088008A0105AB118401DC8401E28401E48401B28401B39000, 9000|send: 00a4080404df07544F00, 9000|send: 00E2000010B80380010A89011DB80380011D89011D, 9000";
        }
        public static string PKCS15EF_TranslateDODF08Eintraege()
        {
            return "send: 00a4080402df0800, 9000|send: 00 e0 00 00 2D622B80020048820504410048018302544F8502030088008A0105AB118401DC8401E28401E48401B28401B39000, 9000|send: 00a4080404df08544F00, 9000|send: 00E2000010B80380010A89011DB80380011D89011D, 9000";
        }
        /// <summary>
        /// Starts with the same entry as PKCS15Authentisieren, then differs from the DF08 variant
        /// only in df07 versus df08.
        /// </summary>
        public static string PKCS15EF_TranslateDF07DOEintraegeLoeschen()
        {
            return "send: 00a4000000, 9000|send: 00a4080402df0700, 9000|send: 00a4080404df07544F00, 9000|send: 00e40000, 9000";
        }
        public static string PKCS15EF_TranslateDF08DOEintraegeLoeschen()
        {
            return "send: 00a4000000, 9000|send: 00a4080402df0800, 9000|send: 00a4080404df08544F00, 9000|send: 00e40000, 9000";
        }
        /// <summary>
        /// The payload of the third entry is written as space-separated groups of bytes, and those
        /// spaces are passed on unchanged in the returned entry.
        /// </summary>
        public static string PKCS15EF_DIREintrag()
        {
            return "send: 00a4000c, 9000|send: 00a4090c022f00, 9000|send: 00 e2 00 00 23 61 214F 0C A000000063504B43532D313550 0B 54 43 4F 53 20 50 4B 43 53 31 3551 04 3F 00 DF 15, 9000";
        }
        /// <summary>
        /// Builds one long script by concatenating literals. Only a '|' at the start of a literal
        /// opens a new entry, so literals without one continue the previous entry. The TokenInfo
        /// write spans seven literals as a single entry and holds the non-hex markers '((', '§§',
        /// '!!$$', '??' and '))', which reach the caller untouched.
        /// </summary>
        public static string PKCS15ApplikationAnlegen()
        {
            // The certificate list is written in four consecutive chunks. The two bytes after 00d6
            // step as 0000, 00FF, 01FE, 02FD (0, 255, 510, 765), and the next byte is the chunk
            // length: FF three times, then 35 (53). Changing one chunk's length therefore means
            // moving every later offset. The same length rule applies to the ODF write, where 18
            // (24) matches its six four-byte groups.
            return
              "# -------------------------------------------------------------------------------------" +
              "|# PKCS#15 App anlegen und strukturen generieren" +
              "|# Create PKCS15 Application (DF15)" +
              "|send: 00e000002A62288302DF158A0105820138AB0E8401A48401E08401A28401E49000840CA000000063504B43532D3135, 9000" +
              "|send: 00a4080402df1500, 9000" +
              "|#Create EF (SE)" +
              "|send: 00e0000027622580020010820504410010018302534585020C0088008A0105AB0B8401B28401B38401E29000, 9000" +
              "|send: 00a4080404df15534500, 9000" +
              "|send: 00E20000107B0E8001018A0105A406950108830100, 9000" +
              "|# Create EF (ODF)" +
              "|send: 00e0000026622480020100820101830250318A0105AB148401B08401B18401D68401D78401A08401E49000, 9000" +
              "|send: 00a4080404df15503100, 9000" +
              "|send: 00d6000018 A0063004 04024401 A4063004 04024402 A8063004 04024404, 9000" +
              "|# Create EF (TokenInfo)" +
              "|send: 00e0000026622480020100820101830250328A0105AB148401B08401B18401D68401D78401A08401E49000, 9000" +
              "|send: 00a4080404 df15 503200, 9000" +
              "|send: 00d60000((" +
              " 30 §§" +
              " 020100" +
              " 04!!$$" +
              "  0C 14 542D53797374656D732049444B65792043617264" +
              " 0C ??" +
              " )) 0302 0780, 9000" +
              "|# Create EF (CDF)" +
              "|send: 00e0000026622480020500820101830244028A0105AB148401B08401B18401D68401D78401A08401E49000, 9000" +
              "|send: 00a4080404df15440200, 9000" +
              "|send: 00d60000FF3030301B0C1645787465726E616C20436572746966696361746520310301003003040181A10C300A300804063F00DF0843313030301B0C1645787465726E616C20436572746966696361746520320301003003040182A10C300A300804063F00DF0843323030301B0C1645787465726E616C20436572746966696361746520330301003003040183A10C300A300804063F00DF0843333030301B0C1645787465726E616C20436572746966696361746520340301003003040184A10C300A300804063F00DF0843343030301B0C1645787465726E616C20436572746966696361746520350301003003040185A10C300A300804063F00DF0843353030301B0C, 9000" +
              "|send: 00d600FFFF1645787465726E616C20436572746966696361746520360301003003040186A10C300A300804063F00DF0843363030301B0C1645787465726E616C20436572746966696361746520370301003003040187A10C300A300804063F00DF0843373030301B0C1645787465726E616C20436572746966696361746520380301003003040188A10C300A300804063F00DF0843383030301B0C1645787465726E616C20436572746966696361746520390301003003040189A10C300A300804063F00DF0843393030301B0C1645787465726E616C2043657274696669636174652041030100300304018AA10C300A300804063F00DF08433A3033301E0C1954727573, 9000" +
               "|send: 00d601FEFF7443656E74657220436572746966696361746520310301003003040171A10C300A300804063F00DF0743313033301E0C19547275737443656E74657220436572746966696361746520320301003003040172A10C300A300804063F00DF0743323033301E0C19547275737443656E74657220436572746966696361746520330301003003040173A10C300A300804063F00DF0743333033301E0C19547275737443656E74657220436572746966696361746520340301003003040174A10C300A300804063F00DF0743343033301E0C19547275737443656E74657220436572746966696361746520350301003003040175A10C300A300804063F00DF074335, 9000" +
               "|send: 00d602FD353033301E0C19547275737443656E74657220436572746966696361746520360301003003040176A10C300A300804063F00DF074336, 9000" +
              "|# Create EF (PrKDF)" +
              "|send: 00e0000026622480020500820101830244018A0105AB148401B08401B18401D68401D78401A08401E49000, 9000" +
              "|send: 00a4080404df15440100, 9000" +
              "|# Create EF (AODF)" +
              "|send: 00e0000026622480020100820101830244048A0105AB148401B08401B18401D68401D78401A08401E49000, 9000" +
              "|send: 00a4080404df15440400, 9000" +
              "|send: 00d60000613030300C0C0350494E030206C00401023003040101A11B3019030200880A010102010602010002010AA00100300404023F00302D30090C0350554B030206C03003040102A11B3019030200890A010102010802010002010AA00101300404023F00, 9000" +
              ""
             ;
        }
    }
}
