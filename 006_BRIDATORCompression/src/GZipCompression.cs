using System;
using System.Runtime.InteropServices;
using System.IO.Compression;
using System.Timers;

namespace BRIDATOR.Compression
{
    /// <summary>
    /// Implements IGZipCompression interface 
    /// </summary>
    [ComVisible(true)]
    [Guid("A5FFE8FF-3F74-44ae-84E9-E961C236D1A0")]
    public class GZipCompression : IGZipCompression
    {
        /// <summary>
        /// Compresses at byte array using the Gzip algorithm and returns the results 
        /// to the referenced output parameter
        /// It uses the GZip class
        /// </summary>
        public void Compress(ref byte[] data, ref byte[] output)
        {
            // The ref on data is only for COM marshalling; data itself is left unchanged.
            output = GZip.Compress(data);
        }

        /// <summary>
        /// Decompresses an array using the Gzip algorithm and returns the results 
        /// to the referenced output parameter
        /// It uses the GZip class
        /// </summary>
        public void Decompress(ref byte[] data, ref byte[] output)
        {
            // Invalid GZip input makes the stream throw, and output is then left as it was.
            output = GZip.Decompress(data);
        }
    }
}
