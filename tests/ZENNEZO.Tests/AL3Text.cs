/*
 * Builds fixed-width AL3 test messages as strings and writes them to a new temporary file. Every
 * group builder goes through Group, and Lines joins their output.
 */
using System;
using System.IO;

namespace ZENNEZO.Tests
{
    /// <summary>
    /// Builds small AL3 texts: each group is its name, its 3-digit length and fields placed at
    /// their 1-based positions in a blank body.
    /// </summary>
    internal static class AL3Text
    {
        public static string Group(string sName, int iLength, params object[] aFields)
        {
            // The first seven characters hold the name and the length as three digits, so names
            // are taken as four characters and lengths as 7 to 999. For example, Group("3MTG",
            // 240) gives "3MTG240" followed by 233 spaces.
            char[] ac = new string(' ', iLength).ToCharArray();
            (sName + iLength.ToString("000")).CopyTo(0, ac, 0, 7);
            // Field arguments come in pairs of a 1-based position and a text. A text that runs
            // past the end of the body makes CopyTo throw.
            for (int i = 0; i < aFields.Length; i += 2)
            {
                string s = (string)aFields[i + 1];
                s.CopyTo(0, ac, (int)aFields[i] - 1, s.Length);
            }
            return new string(ac);
        }

        public static string Lines(params string[] asGroups)
        {
            // Every group ends in CRLF, including the last one.
            return string.Join("\r\n", asGroups) + "\r\n";
        }

        public static string Header(string sContractNo, string sMessageNo)
        {
            return Group("1MHG", 100, 47, sContractNo, 79, sMessageNo);
        }

        public static string Transaction(string sType, string sLevel = "3", string sRouting = " ")
        {
            return Group("2TRG", 220, 22, sLevel, 25, sRouting, 143, "0007", 168, sType, 205, "20240301");
        }

        public static string PolicyInfo(string sPolicyNo, string sLOB)
        {
            return Group("5BPI", 300, 11, "F10001", 31, sPolicyNo, 66, "12345", 72, sLOB, 258, "20240301", 266, "20250301");
        }

        public static string Insured(string sFirst, string sLast)
        {
            return Group("5BIS", 200, 11, "B10001", 17, "5BPIF10001", 31, "P", 40, sFirst, 67, sLast);
        }

        public static string Trailer()
        {
            return Group("3MTG", 240);
        }

        public static string TempFile(string sText, string sName = "policies.al3")
        {
            string sFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(sFolder);
            string sPath = Path.Combine(sFolder, sName);
            // Code page 1252 writes each character as one byte.
            File.WriteAllText(sPath, sText, System.Text.Encoding.GetEncoding(1252));
            return sPath;
        }
    }
}
