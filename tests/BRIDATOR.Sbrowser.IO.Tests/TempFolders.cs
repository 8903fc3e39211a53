/*
 * Gives each test a unique root under the temp folder, with pristine and user paths beneath it.
 * Write creates any missing parent folders before writing, and Dispose removes the whole tree if
 * it exists.
 */
using System;
using System.IO;

namespace BRIDATOR.Sbrowser.IO.Tests
{
    /// <summary>A pristine and a user folder under a fresh temporary folder.</summary>
    public sealed class TempFolders : IDisposable
    {
        public readonly string Root = Path.Combine(Path.GetTempPath(), "sbio-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Both folders are only paths until Write creates them; a folder that gets no file stays
        /// absent.
        /// </summary>
        public string Pristine { get { return Path.Combine(Root, "pristine"); } }
        public string User { get { return Path.Combine(Root, "user"); } }

        public static void Write(string folder, string relativePath, string text)
        {
            string path = Path.Combine(folder, relativePath);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
        }

        public static string Read(string folder, string relativePath)
        {
            return File.ReadAllText(Path.Combine(folder, relativePath));
        }

        public void Dispose()
        {
            if (Directory.Exists(Root))
                Directory.Delete(Root, true);
        }
    }
}
