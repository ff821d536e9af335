// Stand-in for the LZMA SDK's SevenZip API (only the members 007's CompactHelpers calls); the work is done by SharpCompress.
using System.IO;
using SharpCompress.Compressors.LZMA;

namespace SevenZip.Compression.LZMA
{
    /// <summary>
    /// Raw LZMA encoder: WriteCoderProperties writes the 5 property bytes, Code the compressed data
    /// (no end marker; the reader is told the size).
    /// </summary>
    public class Encoder
    {
        private readonly LzmaEncoderProperties _propriedades = new LzmaEncoderProperties(false);

        public void WriteCoderProperties(Stream outStream)
        {
            using (var lzma = new LzmaStream(_propriedades, false, new MemoryStream()))
            {
                var propriedades = lzma.Properties;
                outStream.Write(propriedades, 0, propriedades.Length);
            }
        }

        public void Code(Stream inStream, Stream outStream, long inSize, long outSize, ICodeProgress progress)
        {
            using (var lzma = new LzmaStream(_propriedades, false, new SemFechar(outStream)))
            {
                inStream.CopyTo(lzma);
            }
            progress?.SetProgress(inSize, outStream.Position);
        }

        /// <summary>Leaves the caller's stream open when the LZMA stream is disposed.</summary>
        private class SemFechar : Stream
        {
            private readonly Stream _base;
            public SemFechar(Stream baseStream) { _base = baseStream; }
            public override bool CanRead => false;
            public override bool CanSeek => false;
            public override bool CanWrite => true;
            public override long Length => _base.Length;
            public override long Position { get => _base.Position; set => throw new System.NotSupportedException(); }
            public override void Flush() => _base.Flush();
            public override int Read(byte[] buffer, int offset, int count) => throw new System.NotSupportedException();
            public override long Seek(long offset, SeekOrigin origin) => throw new System.NotSupportedException();
            public override void SetLength(long value) => throw new System.NotSupportedException();
            public override void Write(byte[] buffer, int offset, int count) => _base.Write(buffer, offset, count);
        }
    }
}
