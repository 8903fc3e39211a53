using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Xml.Linq;

namespace ITS.FolderManifest
{
    /// <summary>
    /// Lists every file of a folder by its path relative to the folder and the SHA1 of its
    /// content, and compares two such lists. The manifest file itself is never listed.
    /// </summary>
    public class ManifestManager
    {
        const string MANIFESTFILENAME = ".manifest.xml";

        private string _folderPath = string.Empty;

        public ManifestManager(string folderPath)
        {
            _folderPath = folderPath;
        }

        /// <summary>
        /// Builds the folder's manifest, writes it to .manifest.xml in the folder and returns it.
        /// </summary>
        public string GetManifest()
        {
            XElement manifest = new XElement("manifest");
            foreach (KeyValuePair<string, string> entry in ReadFolder())
                manifest.Add(new XElement("file", new XAttribute("path", entry.Key), new XAttribute("hash", entry.Value)));

            string manifestData = manifest.ToString();
            File.WriteAllText(Path.Combine(_folderPath, MANIFESTFILENAME), manifestData);
            return manifestData;
        }

        /// <summary>
        /// Compares this folder (the source) with a target manifest: toCopy gets the relative paths
        /// that are new or changed in the source, toDelete those found only in the target.
        /// </summary>
        public void VerifyManifest(string targetManifest, out List<string> toCopy, out List<string> toDelete)
        {
            Dictionary<string, string> source = ReadFolder();
            Dictionary<string, string> target = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (XElement file in XElement.Parse(targetManifest).Elements("file"))
                target[(string)file.Attribute("path")] = (string)file.Attribute("hash");

            toCopy = new List<string>();
            toDelete = new List<string>();
            foreach (KeyValuePair<string, string> entry in source)
            {
                string targetHash;
                if (!target.TryGetValue(entry.Key, out targetHash) || !string.Equals(targetHash, entry.Value, StringComparison.OrdinalIgnoreCase))
                    toCopy.Add(entry.Key);
            }
            foreach (string path in target.Keys)
            {
                if (!source.ContainsKey(path))
                    toDelete.Add(path);
            }
        }

        private Dictionary<string, string> ReadFolder()
        {
            Dictionary<string, string> entries = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string root = Path.GetFullPath(_folderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

            foreach (string file in Directory.GetFiles(root, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal))
            {
                string relativePath = file.Substring(root.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                if (string.Equals(relativePath, MANIFESTFILENAME, StringComparison.OrdinalIgnoreCase))
                    continue;
                entries[relativePath] = HashFile(file);
            }
            return entries;
        }

        private static string HashFile(string filePath)
        {
            using (SHA1 sha1 = SHA1.Create())
            using (FileStream stream = File.OpenRead(filePath))
            {
                return BitConverter.ToString(sha1.ComputeHash(stream)).Replace("-", string.Empty);
            }
        }
    }
}
