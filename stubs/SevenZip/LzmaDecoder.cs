// Stand-in for the LZMA SDK's SevenZip API (only the members 007's CompactHelpers calls); the work is done by SharpCompress.
using System.IO;

namespace SevenZip.Compression.LZMA
{
    /// <summary>
    /// Raw LZMA decoder: SetDecoderProperties takes the 5 property bytes, Code writes outSize bytes.
    /// </summary>
    public class Decoder
    {
        private readonly SharpCompress.Compressors.LZMA.Decoder _decoder = new SharpCompress.Compressors.LZMA.Decoder();

        public void SetDecoderProperties(byte[] properties)
        {
            _decoder.SetDecoderProperties(properties);
        }

        public void Code(Stream inStream, Stream outStream, long inSize, long outSize, ICodeProgress progress)
        {
            _decoder.Code(inStream, outStream, inSize, outSize, null);
            progress?.SetProgress(inStream.Position, outStream.Position);
        }
    }
}
