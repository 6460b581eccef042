// Stand-in for CompareShell.exe, the outside compare program that PhxPolenv's CPolicyCompare runs
// as "CompareShell.exe <ini file>".
//
// The [compareal3] section of the ini names the old and new AL3 files (old, new), the outputs
// (text, part, full; textappend, partappend, fullappend = 1 appends) and the record definitions
// (recdef). valdef, transtype, slimpartial and temp are accepted and not used.
// Both AL3 files are read group by group: a 4-character name, a 3-digit length that counts the 7
// header characters, then the body; a run compressed as "ú" + 2 hex digits + character is
// expanded, and line breaks between groups are skipped. Groups are matched by name and by their
// order among the groups of that name; the envelope groups (1xxx, 2TRG, 3MTG) are not compared.
// Record definitions (RECDEF.DAT), one line each: group code at columns 5-8, sequence at 9-13
// (00000 is the group itself), key flag "K" at 19, field start at 23-25 and length at 26-28
// (1-based within the group), English name from column 30. A group without field positions is
// compared as a whole and reported as FULL RECORD.
// Outputs: the text report holds 5ACT groups of 207 characters (the report line starts at column
// 48); the full report has the same lines after two header lines, with the new file's base
// records (2TAG, 2ACI, 5BIS, 9BIS, 5BPI) before the changes under them, and a closing line; the
// partial file is the new file's base records and added or changed groups, in file order.
// Exit code 0 on success; on failure "ErrMes=<message>" is written into the ini section and the
// exit code is 1.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace CompareShell
{
    internal class Group
    {
        public string Name;
        public string Data;
    }

    internal class FieldDef
    {
        public string Name;
        public int Start;
        public int Length;
        public bool Key;
    }

    internal class GroupDef
    {
        public string Name;
        public readonly List<FieldDef> Fields = new List<FieldDef>();
    }

    internal static class Program
    {
        private const string SECTION = "compareal3";
        private const char COMPRESS = 'ú';
        private const int TEXT_COLUMN = 47;
        private const int TEXT_WIDTH = 160;
        private static readonly string[] BaseGroups = { "2TAG", "2ACI", "5BIS", "9BIS", "5BPI" };

        private static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("Usage: CompareShell <ini file>");
                return 2;
            }
            string sIni = args[0].Trim('"');
            try
            {
                Dictionary<string, string> cfg = ReadSection(sIni, SECTION);
                Func<string, string> get = k => cfg.TryGetValue(k, out string v) ? v : "";
                foreach (string k in new[] { "old", "new", "text", "part", "full" })
                    if (get(k).Length == 0) throw new Exception("The ini value '" + k + "' is missing.");
                foreach (string k in new[] { "old", "new" })
                    if (!File.Exists(get(k))) throw new Exception("The AL3 file '" + get(k) + "' does not exist.");

                Dictionary<string, GroupDef> defs = get("recdef").Length > 0 && File.Exists(get("recdef"))
                    ? ReadRecDef(get("recdef")) : new Dictionary<string, GroupDef>();
                List<Group> oldGroups = ReadAL3(File.ReadAllText(get("old")));
                List<Group> newGroups = ReadAL3(File.ReadAllText(get("new")));

                var report = new List<string>();      // 5ACT lines, shared by text and full reports
                var full = new List<string>();
                var partial = new StringBuilder();
                full.Add("CMPH OLD " + get("old"));
                full.Add("CMPH NEW " + get("new"));

                Dictionary<string, Group> oldByKey = KeyGroups(oldGroups);
                var seen = new HashSet<string>();
                var counts = new Dictionary<string, int>();
                Group lastBase = null, writtenBase = null;
                int nAdded = 0, nChanged = 0, nDeleted = 0;
                foreach (Group g in newGroups)
                {
                    string key = NextKey(counts, g.Name);
                    seen.Add(key);
                    if (BaseGroups.Contains(g.Name))
                    {
                        lastBase = g;
                        partial.Append(g.Data);
                    }
                    if (IsEnvelope(g.Name)) continue;
                    var lines = new List<string>();
                    if (!oldByKey.TryGetValue(key, out Group old))
                    {
                        nAdded++;
                        lines.AddRange(Added(g, Def(defs, g.Name)));
                    }
                    else if (old.Data != g.Data)
                    {
                        nChanged++;
                        lines.AddRange(Changed(old, g, Def(defs, g.Name)));
                    }
                    if (lines.Count == 0) continue;
                    if (!BaseGroups.Contains(g.Name)) partial.Append(g.Data);
                    if (lastBase != null && !ReferenceEquals(lastBase, writtenBase))
                    {
                        full.Add(lastBase.Data);
                        writtenBase = lastBase;
                    }
                    report.AddRange(lines);
                    full.AddRange(lines);
                }
                counts.Clear();
                foreach (Group g in oldGroups)
                {
                    string key = NextKey(counts, g.Name);
                    if (IsEnvelope(g.Name) || seen.Contains(key)) continue;
                    nDeleted++;
                    string line = ReportLine("DELETED " + Def(defs, g.Name).Name + ":" + ForText(g, Def(defs, g.Name)));
                    report.Add(line);
                    full.Add(line);
                }
                full.Add(string.Format(CultureInfo.InvariantCulture, "CMPT ADDED {0} CHANGED {1} DELETED {2}", nAdded, nChanged, nDeleted));

                WriteOutput(get("text"), get("textappend") == "1", string.Concat(report.Select(l => l + "\r\n")), Encoding.GetEncoding(1252));
                WriteOutput(get("full"), get("fullappend") == "1", string.Concat(full.Select(l => l + "\r\n")), new UTF8Encoding(false));
                WriteOutput(get("part"), get("partappend") == "1", partial.ToString(), new UTF8Encoding(false));
                return 0;
            }
            catch (Exception ex)
            {
                try
                {
                    WriteErrMes(sIni, ex.Message);
                }
                catch (Exception exIni)
                {
                    Console.Error.WriteLine(exIni.Message);
                }
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }

        private static bool IsEnvelope(string sName)
        {
            return sName.StartsWith("1") || sName == "2TRG" || sName == "3MTG";
        }

        private static string NextKey(Dictionary<string, int> counts, string sName)
        {
            counts.TryGetValue(sName, out int n);
            counts[sName] = n + 1;
            return sName + "#" + n.ToString(CultureInfo.InvariantCulture);
        }

        private static Dictionary<string, Group> KeyGroups(List<Group> groups)
        {
            var counts = new Dictionary<string, int>();
            var result = new Dictionary<string, Group>();
            foreach (Group g in groups) result[NextKey(counts, g.Name)] = g;
            return result;
        }

        private static GroupDef Def(Dictionary<string, GroupDef> defs, string sGroup)
        {
            if (defs.TryGetValue(sGroup, out GroupDef def)) return def;
            return new GroupDef { Name = sGroup };
        }

        private static string Field(Group g, FieldDef f)
        {
            if (f.Start - 1 >= g.Data.Length) return "";
            return g.Data.Substring(f.Start - 1, Math.Min(f.Length, g.Data.Length - f.Start + 1)).Trim();
        }

        private static IEnumerable<FieldDef> Positioned(GroupDef def)
        {
            return def.Fields.Where(f => f.Start > 0 && f.Length > 0);
        }

        private static string ForText(Group g, GroupDef def)
        {
            FieldDef key = Positioned(def).FirstOrDefault(f => f.Key);
            return key == null ? "" : " FOR: " + Field(g, key);
        }

        private static IEnumerable<string> Added(Group g, GroupDef def)
        {
            yield return ReportLine("ADDED " + def.Name + ":");
            foreach (FieldDef f in Positioned(def))
            {
                string sValue = Field(g, f);
                if (sValue.Length > 0)
                    yield return ReportLine("   " + f.Name + ": " + sValue);
            }
        }

        private static IEnumerable<string> Changed(Group old, Group g, GroupDef def)
        {
            FieldDef key = Positioned(def).FirstOrDefault(f => f.Key);
            string sBegin = "CHANGED " + def.Name + ":";
            if (key != null) sBegin += "  " + key.Name + " FOR: " + Field(g, key);
            yield return ReportLine(sBegin);
            List<FieldDef> fields = Positioned(def).ToList();
            if (fields.Count == 0)
            {
                yield return ReportLine("   FULL RECORD TO: " + g.Data.Substring(7).Trim() + " FROM: " + old.Data.Substring(7).Trim());
                yield break;
            }
            foreach (FieldDef f in fields)
            {
                string sNew = Field(g, f), sOld = Field(old, f);
                if (sNew != sOld)
                    yield return ReportLine("   " + f.Name + " TO: " + sNew + " FROM: " + sOld);
            }
        }

        // One 207-character 5ACT group: the header, blanks up to column 48, then the report text.
        private static string ReportLine(string sText)
        {
            if (sText.Length > TEXT_WIDTH) sText = sText.Substring(0, TEXT_WIDTH);
            int iLength = TEXT_COLUMN + TEXT_WIDTH;
            return ("5ACT" + iLength.ToString("000", CultureInfo.InvariantCulture)).PadRight(TEXT_COLUMN) + sText.PadRight(TEXT_WIDTH);
        }

        internal static List<Group> ReadAL3(string sText)
        {
            var groups = new List<Group>();
            int iPos = 0;
            while (true)
            {
                while (iPos < sText.Length && (sText[iPos] == '\r' || sText[iPos] == '\n' || sText[iPos] == '\0')) iPos++;
                if (iPos + 7 > sText.Length) break;
                string sName = sText.Substring(iPos, 4);
                if (!int.TryParse(sText.Substring(iPos + 4, 3), NumberStyles.None, CultureInfo.InvariantCulture, out int iLength) || iLength < 7 || sName.Trim().Length != 4)
                    throw new Exception("Invalid AL3 group header at position " + iPos + ": '" + sText.Substring(iPos, 7) + "'.");
                var sb = new StringBuilder(iLength);
                while (sb.Length < iLength && iPos < sText.Length)
                {
                    char c = sText[iPos];
                    if (c == COMPRESS && iPos + 3 < sText.Length)
                    {
                        int iCount = int.Parse(sText.Substring(iPos + 1, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                        sb.Append(sText[iPos + 3], iCount);
                        iPos += 4;
                    }
                    else
                    {
                        if (c != '\r' && c != '\n') sb.Append(c);
                        iPos++;
                    }
                }
                groups.Add(new Group { Name = sName, Data = sb.ToString() });
            }
            return groups;
        }

        internal static Dictionary<string, GroupDef> ReadRecDef(string sPath)
        {
            var defs = new Dictionary<string, GroupDef>();
            GroupDef current = null;
            foreach (string sLine in File.ReadAllLines(sPath))
            {
                if (sLine.Length < 31) continue;
                string sGroup = sLine.Substring(5, 4);
                string sSeq = sLine.Substring(9, 5);
                string sName = sLine.Substring(30).Trim();
                if (sSeq == "00000")
                {
                    current = new GroupDef { Name = sName };
                    defs[sGroup] = current;
                }
                else if (current != null && defs.TryGetValue(sGroup, out GroupDef def))
                {
                    int.TryParse(sLine.Substring(23, 3), NumberStyles.None, CultureInfo.InvariantCulture, out int iStart);
                    int.TryParse(sLine.Substring(26, 3), NumberStyles.None, CultureInfo.InvariantCulture, out int iLength);
                    def.Fields.Add(new FieldDef { Name = sName, Start = iStart, Length = iLength, Key = char.ToUpperInvariant(sLine[19]) == 'K' });
                }
            }
            return defs;
        }

        private static void WriteOutput(string sPath, bool bAppend, string sContent, Encoding enc)
        {
            using (var sw = new StreamWriter(sPath, bAppend, enc))
                sw.Write(sContent);
        }

        // Reads one section the way GetPrivateProfileString does: names ignore case, values are
        // trimmed and one pair of surrounding quotes is removed.
        internal static Dictionary<string, string> ReadSection(string sIni, string sSection)
        {
            var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            bool bIn = false;
            foreach (string sRaw in File.ReadAllLines(sIni))
            {
                string sLine = sRaw.Trim();
                if (sLine.StartsWith("[") && sLine.EndsWith("]"))
                {
                    bIn = string.Equals(sLine.Substring(1, sLine.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase);
                    continue;
                }
                int iEq = sLine.IndexOf('=');
                if (!bIn || iEq <= 0) continue;
                string sKey = sLine.Substring(0, iEq).Trim();
                string sValue = sLine.Substring(iEq + 1).Trim();
                if (sValue.Length >= 2 && (sValue[0] == '"' || sValue[0] == '\'') && sValue[sValue.Length - 1] == sValue[0])
                    sValue = sValue.Substring(1, sValue.Length - 2);
                if (!values.ContainsKey(sKey)) values[sKey] = sValue;
            }
            return values;
        }

        // Puts ErrMes=<message> into the section (replacing an earlier one), where the caller looks
        // for a line starting with "ErrMes=".
        private static void WriteErrMes(string sIni, string sMessage)
        {
            var lines = File.Exists(sIni) ? File.ReadAllLines(sIni).ToList() : new List<string>();
            string sEntry = "ErrMes=" + sMessage.Replace("\r", " ").Replace("\n", " ");
            int iSection = lines.FindIndex(l => string.Equals(l.Trim(), "[" + SECTION + "]", StringComparison.OrdinalIgnoreCase));
            if (iSection < 0)
            {
                lines.Add("[" + SECTION + "]");
                iSection = lines.Count - 1;
            }
            int iEnd = iSection + 1;
            while (iEnd < lines.Count && !lines[iEnd].TrimStart().StartsWith("[")) iEnd++;
            int iOld = lines.FindIndex(iSection + 1, iEnd - iSection - 1, l => l.StartsWith("ErrMes=", StringComparison.OrdinalIgnoreCase));
            if (iOld >= 0) lines[iOld] = sEntry;
            else lines.Insert(iEnd, sEntry);
            File.WriteAllLines(sIni, lines);
        }
    }
}
