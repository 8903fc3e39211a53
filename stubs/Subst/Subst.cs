// Stand-in for Windows' subst.exe (maps a drive letter to a folder). Under Mono a path such as
// "Q:\Documents" is the relative path "Q:/Documents", so a drive "Q:" is a symbolic link named "Q:"
// in the current directory. "subst" lists the links as "Q:\: => target", "subst Q: dir" makes one,
// "subst Q: /D" removes it.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

static class Subst
{
    [DllImport("libc", SetLastError = true)] static extern int symlink(string target, string linkpath);
    [DllImport("libc", SetLastError = true)] static extern int readlink(string path, byte[] buffer, int size);
    [DllImport("libc", SetLastError = true)] static extern int unlink(string path);

    static string Target(string link)
    {
        var buffer = new byte[4096];
        int length = readlink(link, buffer, buffer.Length);
        return length < 0 ? null : Encoding.UTF8.GetString(buffer, 0, length);
    }

    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            foreach (string entry in Directory.GetFileSystemEntries("."))
            {
                string name = Path.GetFileName(entry);
                string target = name.Length == 2 && name[1] == ':' ? Target(name) : null;
                if (target != null) Console.WriteLine($"{name}\\: => {target}");
            }
            return 0;
        }
        string drive = args[0].TrimEnd('\\').ToUpperInvariant();
        if (drive.Length != 2 || drive[1] != ':' || args.Length < 2)
        {
            Console.Error.WriteLine("Incorrect number of parameters - " + string.Join(" ", args));
            return 1;
        }
        if (args[1].Equals("/D", StringComparison.OrdinalIgnoreCase))
        {
            if (Target(drive) == null || unlink(drive) != 0)
            {
                Console.Error.WriteLine("Invalid parameter - " + drive);
                return 1;
            }
            return 0;
        }
        if (Target(drive) != null)
        {
            Console.Error.WriteLine("Drive already SUBSTed");
            return 1;
        }
        string folder = Path.GetFullPath(args[1]);
        if (!Directory.Exists(folder))
        {
            Console.Error.WriteLine("Path not found - " + args[1]);
            return 1;
        }
        return symlink(folder, drive) == 0 ? 0 : 1;
    }
}
