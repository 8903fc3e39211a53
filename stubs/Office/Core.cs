// Stand-in for Microsoft.Office.Core (office.dll) and the running Office process: Office cannot be
// had here, so each stand-in application starts a process of the real one's name (EXCEL, POWERPNT,
// MSACCESS, WINWORD, OUTLOOK) that lives until Quit, and keeps its documents as plain text files.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Core
{
    public enum MsoAutomationSecurity { msoAutomationSecurityLow = 1, msoAutomationSecurityByUI = 2, msoAutomationSecurityForceDisable = 3 }

    public enum MsoTriState { msoTrue = -1, msoFalse = 0, msoCTrue = 1, msoTriStateToggle = -3, msoTriStateMixed = -2 }

    [ComVisible(true)]
    public class CommandBars
    {
        public bool DisableAskAQuestionDropdown { get; set; }
    }

    [ComVisible(true)]
    public class Assistant
    {
        public bool On { get; set; }
    }

    /// <summary>The process that stands for the Office program; it ends with the host or on Quit.</summary>
    public sealed class OfficeProcess
    {
        private readonly Process _process;

        public OfficeProcess(string name)
        {
            // A copy of the shell under the program's name, waiting for this process to end.
            string folder = Path.Combine(Path.GetTempPath(), "OfficeStandIn");
            Directory.CreateDirectory(folder);
            string program = Path.Combine(folder, name);
            if (!File.Exists(program)) File.Copy("/bin/sh", program);
            var info = new ProcessStartInfo(program, $"-c \"while kill -0 {Process.GetCurrentProcess().Id} 2>/dev/null; do sleep 1; done\"")
            {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            _process = Process.Start(info);
            // The child takes the program's name only once it runs it; callers look it up by name at once.
            for (var wait = Stopwatch.StartNew(); wait.ElapsedMilliseconds < 10000; System.Threading.Thread.Sleep(10))
                if (Array.Exists(Process.GetProcessesByName(name), p => p.Id == _process.Id)) break;
        }

        public int Id => _process.Id;

        public void Quit()
        {
            try { if (!_process.HasExited) _process.Kill(); } catch (InvalidOperationException) { } catch (System.ComponentModel.Win32Exception) { }
        }
    }

    /// <summary>A document file in sections: "[name]" lines open a section, "#key=value" lines before them are properties.</summary>
    public sealed class SectionFile
    {
        public Dictionary<string, string> Properties = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public List<KeyValuePair<string, List<string>>> Sections = new List<KeyValuePair<string, List<string>>>();

        public static SectionFile Load(string path)
        {
            var file = new SectionFile();
            List<string> lines = null;
            foreach (string raw in File.ReadAllText(path, Encoding.UTF8).Split(new[] { "\r\n", "\n" }, StringSplitOptions.None))
            {
                string line = raw;
                if (lines == null && line.StartsWith("#") && line.Contains("="))
                {
                    int eq = line.IndexOf('=');
                    file.Properties[line.Substring(1, eq - 1)] = line.Substring(eq + 1);
                }
                else if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    lines = new List<string>();
                    file.Sections.Add(new KeyValuePair<string, List<string>>(line.Substring(1, line.Length - 2), lines));
                }
                else if (lines != null && line.Length > 0)
                {
                    lines.Add(line);
                }
            }
            return file;
        }

        public void Save(string path)
        {
            var text = new StringBuilder();
            foreach (var p in Properties) text.Append('#').Append(p.Key).Append('=').Append(p.Value).Append('\n');
            foreach (var s in Sections)
            {
                text.Append('[').Append(s.Key).Append("]\n");
                foreach (string line in s.Value) text.Append(line).Append('\n');
            }
            File.WriteAllText(path, text.ToString(), new UTF8Encoding(false));
        }

        /// <summary>1-based index or name lookup shared by the stand-in collections.</summary>
        public static T Find<T>(IList<T> items, object index, Func<T, string> name)
        {
            if (index is string key)
            {
                foreach (T item in items) if (string.Equals(name(item), key, StringComparison.OrdinalIgnoreCase)) return item;
                throw new COMException("The item was not found.", unchecked((int)0x8002000B));
            }
            int i = Convert.ToInt32(index);
            if (i < 1 || i > items.Count) throw new COMException("The index is out of range.", unchecked((int)0x8002000B));
            return items[i - 1];
        }
    }
}
