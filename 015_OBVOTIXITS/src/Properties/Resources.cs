/*
 * Resolves the typed resource properties through one lazily created manager that maps each
 * flattened key back to the real manifest resource name. It then reads that resource either as
 * text or as raw bytes. GetBitmap turns the bytes into an image, and the string properties go
 * through GetString, which gives null for any resource that reads as bytes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Text;

namespace OBVOTIX.ITS.Properties
{
    /// <summary>
    /// The assembly's resources: the files under Resources\ are embedded under their relative
    /// path, and each is found by that path with '/', '\', '.' and '-' replaced by '_'
    /// ("scripts/jquery-3.4.1.min.js" is scripts_jquery_3_4_1_min_js). Text files come back as
    /// strings, all others as byte arrays.
    /// </summary>
    internal class Resources
    {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager
        {
            get
            {
                // Built on first use and reused after that, so the manifest names are indexed only
                // once.
                if (resourceMan == null)
                    resourceMan = new FileResourceManager(typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static Bitmap DefaultDialog1_png { get { return GetBitmap("DefaultDialog1_png"); } }
        internal static Bitmap DefaultDialog2_png { get { return GetBitmap("DefaultDialog2_png"); } }
        internal static Bitmap DefaultDialogOK_png { get { return GetBitmap("DefaultDialogOK_png"); } }
        internal static Bitmap DefaultRecovered_png { get { return GetBitmap("DefaultRecovered_png"); } }
        internal static Bitmap DefaultRecovering_png { get { return GetBitmap("DefaultRecovering_png"); } }
        internal static string DefaultDialog1_txt { get { return ResourceManager.GetString("DefaultDialog1_txt"); } }
        internal static string DefaultDialog2_txt { get { return ResourceManager.GetString("DefaultDialog2_txt"); } }
        internal static string DefaultDialogOK_txt { get { return ResourceManager.GetString("DefaultDialogOK_txt"); } }
        internal static string DefaultRecovered_txt { get { return ResourceManager.GetString("DefaultRecovered_txt"); } }
        internal static string DefaultRecovering_txt { get { return ResourceManager.GetString("DefaultRecovering_txt"); } }
        internal static string Translations_xml { get { return ResourceManager.GetString("Translations_xml"); } }

        private static Bitmap GetBitmap(string name)
        {
            // For a name that maps to no resource, GetObject gives null, and the MemoryStream
            // constructor then throws ArgumentNullException instead of giving a null bitmap.
            return new Bitmap(new MemoryStream((byte[])ResourceManager.GetObject(name)));
        }

        private class FileResourceManager : ResourceManager
        {
            /// <summary>
            /// The extension alone decides between string and byte[], ignoring case, so "A.JS" is
            /// text and "icon.png" is bytes.
            /// </summary>
            private static readonly HashSet<string> textExtensions = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            {
                ".js", ".css", ".htm", ".html", ".xml", ".txt", ".svg", ".json"
            };
            private readonly Assembly assembly;
            /// <summary>
            /// Keys compare ordinally, so lookups are case-sensitive. Two resources that flatten to
            /// the same key, such as "a-b.js" and "a_b.js" (both a_b_js), leave only the one
            /// enumerated last.
            /// </summary>
            private readonly Dictionary<string, string> names = new Dictionary<string, string>(StringComparer.Ordinal);

            public FileResourceManager(Assembly assembly)
            {
                this.assembly = assembly;
                // Example: "DefaultDialog1.png" becomes "DefaultDialog1_png", the key that
                // DefaultDialog1_png looks up.
                foreach (string resource in assembly.GetManifestResourceNames())
                    names[resource.Replace("/", "_").Replace("\\", "_").Replace(".", "_").Replace("-", "_")] = resource;
            }

            public override object GetObject(string name, CultureInfo culture)
            {
                string resource;
                // A null or unknown name gives null instead of throwing.
                if (name == null || !names.TryGetValue(name, out resource))
                    return null;
                using (Stream stream = assembly.GetManifestResourceStream(resource))
                {
                    // Detection of byte order marks is on, so a file with a BOM is decoded by that
                    // BOM instead of as UTF-8.
                    if (textExtensions.Contains(Path.GetExtension(resource)))
                        using (StreamReader reader = new StreamReader(stream, Encoding.UTF8, true))
                            return reader.ReadToEnd();
                    MemoryStream bytes = new MemoryStream();
                    stream.CopyTo(bytes);
                    return bytes.ToArray();
                }
            }

            public override object GetObject(string name)
            {
                // The culture is ignored throughout, so every culture gets the same embedded file.
                return GetObject(name, null);
            }

            public override string GetString(string name, CultureInfo culture)
            {
                // A byte resource is not a string, so this gives null for it.
                return GetObject(name, culture) as string;
            }

            public override string GetString(string name)
            {
                return GetString(name, null);
            }
        }
    }
}
