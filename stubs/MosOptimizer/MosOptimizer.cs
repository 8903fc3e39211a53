// Stand-in for the optimizer library that 015's Engine.cs imports (not served here). The real
// one shrinks Office documents before they go into the result file; this one supports no file
// type, so Engine adds every file to the result file unchanged.
using System;
using System.IO;

namespace CertiportMos
{
    public static class MosOptimizer
    {
        public static bool IsSupportedFileType(string extension)
        {
            return false;
        }

        /// <summary>Gives the file back as it came: its name and a copy of its bytes.</summary>
        public static Tuple<string, MemoryStream> OptimizeFile(string fileName, MemoryStream data, string[] optimizerSettings, string resultId)
        {
            MemoryStream copy = new MemoryStream();
            data.Position = 0;
            data.CopyTo(copy);
            copy.Position = 0;
            return Tuple.Create(fileName, copy);
        }
    }
}
