// Stand-in for Windows' regedit.exe, for "regedit /S file.reg" only: imports a "Windows Registry
// Editor Version 5.00" file into the registry that Microsoft.Win32.Registry gives (Mono keeps it in
// a file store). Keys "[path]" are created, "[-path]" deleted; values are strings, dword:, hex:,
// hex(2): (expand string), hex(7): (multi-string), hex(b): (qword), or "-" to delete.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.Win32;

static class Regedit
{
    static int Main(string[] args)
    {
        // Options are "/S" and the like; a file's path here may start with "/" too.
        string file = args.FirstOrDefault(a => !(a.Length == 2 && a.StartsWith("/")));
        // The header line is never checked, so any text file is imported. regedit refuses a file
        // that is not a registry script.
        if (file == null || !File.Exists(file)) return 1;
        RegistryKey key = null;
        foreach (string line in Lines(File.ReadAllText(file)))
        {
            if (line.StartsWith("[-") && line.EndsWith("]"))
            {
                key?.Dispose();
                key = null;
                string path = line.Substring(2, line.Length - 3);
                Root(path, out string sub)?.DeleteSubKeyTree(sub, false);
            }
            else if (line.StartsWith("[") && line.EndsWith("]"))
            {
                key?.Dispose();
                key = Root(line.Substring(1, line.Length - 2), out string sub)?.CreateSubKey(sub);
            }
            else if (key != null && (line.StartsWith("\"") || line.StartsWith("@=")))
            {
                SetValue(key, line);
            }
        }
        key?.Dispose();
        return 0;
    }

    /// <summary>Logical lines: a trailing "\" joins the next line; blank lines and ";" comments drop.</summary>
    static IEnumerable<string> Lines(string text)
    {
        var current = new StringBuilder();
        foreach (string raw in text.Replace("\r\n", "\n").Split('\n'))
        {
            string line = raw.Trim();
            if (line.EndsWith("\\") && !line.EndsWith("\\\"")) { current.Append(line, 0, line.Length - 1); continue; }
            current.Append(line);
            string whole = current.ToString();
            current.Clear();
            if (whole.Length > 0 && !whole.StartsWith(";")) yield return whole;
        }
    }

    static RegistryKey Root(string path, out string sub)
    {
        int slash = path.IndexOf('\\');
        string hive = slash < 0 ? path : path.Substring(0, slash);
        sub = slash < 0 ? "" : path.Substring(slash + 1);
        switch (hive.ToUpperInvariant())
        {
            case "HKEY_CURRENT_USER": case "HKCU": return Registry.CurrentUser;
            case "HKEY_LOCAL_MACHINE": case "HKLM": return Registry.LocalMachine;
            case "HKEY_USERS": case "HKU": return Registry.Users;
            case "HKEY_CLASSES_ROOT": case "HKCR": return Registry.ClassesRoot;
            case "HKEY_CURRENT_CONFIG": return Registry.CurrentConfig;
        }
        return null;
    }

    static void SetValue(RegistryKey key, string line)
    {
        string name;
        int pos;
        if (line.StartsWith("@=")) { name = ""; pos = 2; }
        else
        {
            name = ReadString(line, 0, out pos);
            if (pos >= line.Length || line[pos] != '=') return;
            pos++;
        }
        string data = line.Substring(pos);
        if (data == "-") { key.DeleteValue(name, false); return; }
        if (data.StartsWith("\"")) { key.SetValue(name, ReadString(data, 0, out _), RegistryValueKind.String); return; }
        if (data.StartsWith("dword:", StringComparison.OrdinalIgnoreCase))
        {
            key.SetValue(name, unchecked((int)uint.Parse(data.Substring(6), NumberStyles.HexNumber)), RegistryValueKind.DWord);
            return;
        }
        int colon = data.IndexOf(':');
        if (colon < 0) return;
        string type = data.Substring(0, colon).ToLowerInvariant();
        byte[] bytes = data.Substring(colon + 1).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
            .Select(b => byte.Parse(b.Trim(), NumberStyles.HexNumber)).ToArray();
        // Any other hex(n) type is skipped without storing anything, while regedit stores the
        // bytes under that value type.
        switch (type)
        {
            case "hex": key.SetValue(name, bytes, RegistryValueKind.Binary); break;
            case "hex(2)": key.SetValue(name, Encoding.Unicode.GetString(bytes).TrimEnd('\0'), RegistryValueKind.ExpandString); break;
            case "hex(7)": key.SetValue(name, Encoding.Unicode.GetString(bytes).TrimEnd('\0').Split('\0'), RegistryValueKind.MultiString); break;
            case "hex(b)": key.SetValue(name, BitConverter.ToInt64(bytes.Concat(new byte[8]).Take(8).ToArray(), 0), RegistryValueKind.QWord); break;
            case "hex(4)": key.SetValue(name, BitConverter.ToInt32(bytes.Concat(new byte[4]).Take(4).ToArray(), 0), RegistryValueKind.DWord); break;
        }
    }

    /// <summary>A quoted string starting at start, with \\ and \" escapes; end is the index after its closing quote.</summary>
    static string ReadString(string text, int start, out int end)
    {
        var value = new StringBuilder();
        int i = start + 1;
        for (; i < text.Length && text[i] != '"'; i++)
        {
            if (text[i] == '\\' && i + 1 < text.Length) i++;
            value.Append(text[i]);
        }
        end = i + 1;
        return value.ToString();
    }
}
