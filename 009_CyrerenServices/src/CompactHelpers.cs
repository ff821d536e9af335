using Ionic.Zip;

namespace Cyreren.Services;

/// <summary>
/// Zip (DotNetZip, ZipCrypto password) and raw LZMA helpers. An LZMA file is 5 bytes of coder
/// properties, the 8-byte uncompressed length, then the data.
/// </summary>
public static class CompactHelpers
{
    /// <summary>
    /// Extracts the zip into a new folder under pastaTemporaria and copies its single file to
    /// destinyFilename. An empty password means the archive has none.
    /// </summary>
    public static void DescompactZipFile(string sourceFilename, string destinyFilename, string password, string pastaTemporaria)
    {
        if (string.IsNullOrWhiteSpace(sourceFilename) || string.IsNullOrWhiteSpace(destinyFilename))
            throw new Exception("Arquivos de origem e destino obrigatórios");

        var tempfolder = Path.Combine(pastaTemporaria, Guid.NewGuid().ToString());

        using (ZipFile zip = ZipFile.Read(sourceFilename))
        {
            if (!string.IsNullOrEmpty(password))
                zip.Password = password;

            zip.ExtractAll(tempfolder, ExtractExistingFileAction.OverwriteSilently);
        }

        File.Copy(Directory.GetFiles(tempfolder).First(), destinyFilename, true);
    }

    /// <summary>
    /// Compacts a whole folder (subfolders included) into pastaDestino/nome.zip and returns its path.
    /// </summary>
    public static string CompactZipDirectory(string diretorio, string nome, string pastaDestino)
    {
        Directory.CreateDirectory(pastaDestino);
        var zipPath = Path.Combine(pastaDestino, nome + ".zip");

        using (ZipFile zip = new ZipFile())
        {
            zip.AddDirectory(diretorio, "");
            zip.Save(zipPath);
        }

        return zipPath;
    }

    public static void DescompactLZMAFile(string sourceFilename, string destinyFilename)
    {
        if (string.IsNullOrWhiteSpace(sourceFilename) || string.IsNullOrWhiteSpace(destinyFilename))
            throw new Exception("Arquivos de origem e destino obrigatórios");

        var coder = new SharpCompress.Compressors.LZMA.Decoder();
        using var input = new FileStream(sourceFilename, FileMode.Open, FileAccess.Read);
        // Creating the output truncates the destination before decoding, so a failed decode
        // leaves it damaged; the caller then overwrites it with a plain copy.
        using var output = new FileStream(destinyFilename, FileMode.Create);

        byte[] properties = new byte[5];
        input.ReadExactly(properties, 0, 5);
        byte[] lengthBytes = new byte[8];
        input.ReadExactly(lengthBytes, 0, 8);
        long length = BitConverter.ToInt64(lengthBytes, 0);
        coder.SetDecoderProperties(properties);
        coder.Code(input, output, input.Length, length, null);
    }
}
