using System;
using System.Runtime.InteropServices;

namespace BRIDATOR.Compression
{
    /// <summary>
    /// Defines a new GZip Compression interface
    /// </summary>
    [ComVisible(true)]
    [Guid("4DC14CE5-826B-4b52-85D8-C3523F6552C2")]
    public interface IGZipCompression
    {
        /// <summary>
        /// Replaces output with the GZip form of data; whatever output held before is discarded.
        /// </summary>
        void Compress(ref byte[] data, ref byte[] output);

        /// <summary>
        /// Replaces output with the restored bytes, trimmed to their real length.
        /// </summary>
        void Decompress(ref byte[] data, ref byte[] output);
    }
}
