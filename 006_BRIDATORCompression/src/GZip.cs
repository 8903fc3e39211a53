/*
 * Compresses and decompresses whole byte arrays in memory using the GZip format, with Compress
 * producing a complete GZip stream that Decompress can read back. The two static methods share no
 * state and can be called in any order.
 */
using System;
using System.IO;
using System.IO.Compression;

namespace BRIDATOR.Compression
{
    public class GZip
    {
        public static byte[] Compress(byte[] data)
        {
            byte[] output = null;

            using (MemoryStream newStreamForCompressedData = new MemoryStream())
            {
                // The true argument keeps the memory stream open after this stream is disposed;
                // disposing writes the final block, so the result is read only after this block
                // ends.
                using (System.IO.Compression.GZipStream compressionStream = new System.IO.Compression.GZipStream(newStreamForCompressedData, CompressionMode.Compress, true))
                {
                    compressionStream.Write(data, 0, data.Length);
                }

                output = new byte[newStreamForCompressedData.Length];
                newStreamForCompressedData.Position = 0;
                newStreamForCompressedData.Read(output, 0, output.Length);
            }

            return output;
        }

        public static byte[] Decompress(byte[] data)
        {
            const int BufferSize = 65536;
            byte[] output = null;
            using (MemoryStream compressedStream = new MemoryStream(data))
            {
                compressedStream.Position = 0;
                int DataSize = -1;
                int Offset = 0;
                byte[] Buffer = new byte[Math.Max(data.Length, BufferSize)];
                output = new byte[data.Length];
                using (GZipStream decompressionStream = new GZipStream(compressedStream, CompressionMode.Decompress))
                {
                    while (DataSize != 0)
                    {
                        DataSize =  decompressionStream.Read(Buffer, 0, Buffer.Length);
                        if (DataSize > 0)
                        {
                            if (output.Length < Offset + DataSize)
                            {
                                // Grows by a full buffer length, so output usually has spare room.
                                // Example: with a 100-byte input the buffer is 65536 bytes, and a
                                // first read of 500 bytes resizes output to 65636.
                                Array.Resize(ref output, output.Length + Buffer.Length);                                
                            }

                            System.Buffer.BlockCopy(Buffer, 0, output, Offset, DataSize);
                            Offset += DataSize;
                        }
                    }
                    // Trims the spare room so the result holds exactly the decompressed bytes.
                    if (Offset < output.Length)
                    {
                        Array.Resize(ref output, Offset);
                    }
                }
            }
            return output;
        }
    }
}
