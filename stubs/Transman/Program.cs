// Stand-in for the IVANS Transfer Manager program (Transman.exe) that 008's CIVANSDownload runs as
// "Transman.exe /A /R:AIDOWN;CLMDWN /UI- /X:<Account>.<UserID>;..." after writing its
// configuration into Data\Config\PartnerXE.tmc beside the program.
//
// The configuration files (Data\Config\*.tmc) hold [MAILBOX] sections (Account, UserID, ...) and
// [RECVCLASS] sections (ClassCode, LocalPath, LocalFileName with %a for the sender's code and %f
// for the file name); "key = value" and "key=value" are both read. The IVANS network cannot be
// reached from here, so the mailboxes are folders beside the program:
// Data\Mailbox\<Account>.<UserID>\<ClassCode>\<sender code>\<file>. For each mailbox named by /X
// (all configured ones when /X is absent) and each class named by /R (all when absent), every file
// waiting there is received: moved to the class's LocalPath under its LocalFileName.
// /A (run unattended) and /UI- (no window) are accepted. Exit code 0; on a failure the message
// goes to standard error and the exit code is 1.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Transman
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            try
            {
                // The folder of the program, also when it is started by a path written with backslashes.
                string home = Path.GetDirectoryName(typeof(Program).Assembly.Location.Replace('\\', Path.DirectorySeparatorChar));
                var sections = new List<KeyValuePair<string, Dictionary<string, string>>>();
                foreach (string file in Directory.GetFiles(Path.Combine(home, "Data", "Config"), "*.tmc"))
                    ReadConfig(file, sections);

                string[] mailboxes = Option(args, "/X:") ?? sections.Where(s => s.Key == "MAILBOX")
                    .Select(s => Value(s.Value, "Account") + "." + Value(s.Value, "UserID")).ToArray();
                string[] classes = Option(args, "/R:");

                foreach (string mailbox in mailboxes.Distinct(StringComparer.OrdinalIgnoreCase))
                {
                    foreach (var recv in sections.Where(s => s.Key == "RECVCLASS"))
                    {
                        string classCode = Value(recv.Value, "ClassCode");
                        if (classes != null && !classes.Contains(classCode, StringComparer.OrdinalIgnoreCase)) continue;
                        string inbox = Path.Combine(home, "Data", "Mailbox", mailbox, classCode);
                        if (!Directory.Exists(inbox)) continue;
                        foreach (string senderDir in Directory.GetDirectories(inbox))
                        {
                            foreach (string file in Directory.GetFiles(senderDir))
                            {
                                string name = Value(recv.Value, "LocalFileName").Replace("%a", Path.GetFileName(senderDir)).Replace("%f", Path.GetFileName(file));
                                string localPath = Value(recv.Value, "LocalPath").Replace('\\', Path.DirectorySeparatorChar);
                                Directory.CreateDirectory(localPath);
                                File.Move(file, Path.Combine(localPath, name));
                            }
                        }
                    }
                }
                return 0;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }

        private static void ReadConfig(string file, List<KeyValuePair<string, Dictionary<string, string>>> sections)
        {
            Dictionary<string, string> current = null;
            foreach (string raw in File.ReadAllLines(file))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    current = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    sections.Add(new KeyValuePair<string, Dictionary<string, string>>(line.Substring(1, line.Length - 2).ToUpperInvariant(), current));
                }
                else if (current != null && line.IndexOf('=') > 0)
                {
                    current[line.Substring(0, line.IndexOf('=')).Trim()] = line.Substring(line.IndexOf('=') + 1).Trim();
                }
            }
        }

        private static string Value(Dictionary<string, string> section, string key)
        {
            return section.TryGetValue(key, out string value) ? value : "";
        }

        private static string[] Option(string[] args, string prefix)
        {
            string arg = args.FirstOrDefault(a => a.StartsWith(prefix, StringComparison.OrdinalIgnoreCase));
            return arg?.Substring(prefix.Length).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
        }
    }
}
