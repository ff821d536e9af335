// Stand-in for the LZMA SDK's SevenZip API (only the members 007's CompactHelpers calls); the work is done by SharpCompress.
namespace SevenZip
{
    public interface ICodeProgress
    {
        void SetProgress(long inSize, long outSize);
    }
}
