/*
 * Round-trips bytes through the static GZip helpers and text through the IGZipCompression
 * interface, checking the gzip header, that repetitive text shrinks, and that decompression
 * restores the input exactly.
 */
using System.Text;
using BRIDATOR.Compression;
using Xunit;

namespace BRIDATOR.Compression.Tests
{
    public class GZipTests
    {
        [Fact]
        public void BytesRoundTripThroughGZip()
        {
            byte[] data = { 0, 1, 2, 3, 250, 251, 252, 253, 0, 0, 0, 0, 0, 0, 0 };
            byte[] packed = GZip.Compress(data);
            // The bytes 0x1f and 0x8b are the gzip format's magic number, so the output is a gzip
            // stream and not raw deflate data.
            Assert.Equal(0x1f, packed[0]);
            Assert.Equal(0x8b, packed[1]);
            Assert.Equal(data, GZip.Decompress(packed));
        }

        [Fact]
        public void StringRoundTripsThroughTheComInterface()
        {
            string text = new string('x', 500) + " résumé ";
            byte[] input = Encoding.UTF8.GetBytes(text), packed = null, unpacked = null;
            IGZipCompression gzip = new GZipCompression();
            gzip.Compress(ref input, ref packed);
            Assert.True(packed.Length < input.Length);
            gzip.Decompress(ref packed, ref unpacked);
            Assert.Equal(text, Encoding.UTF8.GetString(unpacked));
        }
    }
}
