using Ionic.Zip;
using SevenZip;
using SevenZip.Compression.LZMA;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace Cyreren.Core.Helpers
{
    /// <summary>
    /// Zip (DotNetZip) and raw LZMA helpers; all temporary output goes under the Cyreren temp
    /// folder.
    /// </summary>
    public static class CompactHelpers
    {
        /// <summary>
        /// Descompacta um arquivo .zip e substitui um arquivo existente pelo resultado da descompactação
        /// </summary>
        /// <param name="sourceFilename">Caminho do arquivo .zip</param>
        /// <param name="destinyFilename">Arquivo para substituição</param>
        public static void DescompactZipFile(string sourceFilename, string destinyFilename)
        {
            // An empty password means no password is set on the archive.
            DescompactZipFile(sourceFilename, destinyFilename, "");
        }

        public static void DescompactZipFile(string sourceFilename, string destinyFilename, string password)
        {
            void Validate()
            {
                if (string.IsNullOrWhiteSpace(sourceFilename) || string.IsNullOrWhiteSpace(destinyFilename))
                    throw new Exception("Arquivos de origem e destino obrigatórios");
            }

            Validate();

            // Pasta temporaria de descompactacao
            var tempfolder = PastasPadrao.GetArquivoTemporario();

            using (ZipFile zip = ZipFile.Read(sourceFilename))
            {
                // Configurar a senha no arquivo zip
                if (!string.IsNullOrEmpty(password))
                    zip.Password = password;

                // Extrair todo o arquivo zip para a pasta temporária
                zip.ExtractAll(tempfolder, ExtractExistingFileAction.OverwriteSilently);
            }

            // Descompacta o único arquivo contido na pasta temporária para o destino informado
            File.Copy(Directory.GetFiles(tempfolder).First(), destinyFilename, true);
        }

        /// <summary>
        /// Compacta um arquivo para a pasta temporária do Cyreren, utilizando o formato .zip
        /// </summary>
        /// <param name="file">Caminho para o arquivo</param>
        /// <param name="onlyStore">Indica se deve ou não comprimir o arquivo</param>
        /// <returns>Caminho completo do arquivo compactado</returns>
        public static string CompactZipFile(string file, string password, bool onlyStore)
        {
            // Obtém a pasta temporária do Cyreren
            var tempFolder = PastasPadrao.GetPastaTemporaria();

            // Obtém o nome do arquivo
            var fileName = Path.GetFileName(file);

            // Compõe o caminho final do arquivo com a pasta temporária e a extensão .zip
            var zipPath = Path.Combine(tempFolder, fileName + ".zip");

            using (ZipFile zip = new ZipFile())
            {
                // Configurar a senha no arquivo zip
                if (!string.IsNullOrEmpty(password))
                    zip.Password = password;

                // Configura o nível de compressão para armazenamento sem compressão ou compressão máxima, de acordo com o parâmetro
                zip.CompressionLevel = onlyStore ? Ionic.Zlib.CompressionLevel.None : Ionic.Zlib.CompressionLevel.BestCompression;

                // Adiciona o arquivo ao arquivo .zip
                zip.AddFile(file, "");

                // Salva o arquivo .zip na pasta temporária
                zip.Save(zipPath);
            }

            // Retorna o caminho completo do arquivo compactado
            return zipPath;
        }

        /// <summary>
        /// Compacta um arquivo para a pasta temporária do Cyreren, utilizando o formato .zip
        /// </summary>
        /// <param name="file">Caminho para o arquivo</param>
        /// <param name="onlyStore">Indica se deve ou não comprimir o arquivo</param>
        /// <param name="deleteFile">Indica se o arquivo original deve ser apagado depois de compactado</param>
        /// <returns>Caminho completo do arquivo compactado</returns>
        public static string CompactZipFile(string file, bool onlyStore = false, bool deleteFile = false)
        {
            var zipPath = CompactZipFile(file, "", onlyStore);
            if (deleteFile)
                File.Delete(file);
            return zipPath;
        }

        public static async Task<string> CompactLZMAFile(string file)
        {
            // Obtém a pasta temporária do Cyreren
            var tempFolder = PastasPadrao.GetPastaTemporaria();

            return await CompactLZMAFile(file, tempFolder);
        }

        public static async Task<string> CompactLZMAFile(string file, string destinyFolder)
        {
            // Obtém o nome do arquivo
            var fileName = Path.GetFileName(file);

            // Compõe o caminho final do arquivo com a pasta de destino e a extensão .7z
            var newFullPath = Path.Combine(destinyFolder, fileName + ".7z");

            await CompressFileLZMA(file, newFullPath);

            return newFullPath;
        }

        /// <summary>
        /// Descompacta um arquivo .7z e substitui um arquivo existente pelo resultado da descompactação
        /// </summary>
        /// <param name="sourceFilename">Caminho do arquivo .7z</param>
        /// <param name="destinyFilename">Arquivo para substituição</param>
        public static void DescompactLZMAFile(string sourceFilename, string destinyFilename)
        {
            void Validate()
            {
                if (string.IsNullOrWhiteSpace(sourceFilename) || string.IsNullOrWhiteSpace(destinyFilename))
                    throw new Exception("Arquivos de origem e destino obrigatórios");
            }

            Validate();

            DecompressFileLZMA(sourceFilename, destinyFilename);
        }

        private static async Task CompressFileLZMA(string inFile, string outFile)
        {
            await Task.Run(() =>
            {
                Encoder coder = new Encoder();
                using (FileStream input = new FileStream(inFile, FileMode.Open, FileAccess.Read))
                {
                    using (FileStream output = new FileStream(outFile, FileMode.Create))
                    {
                        // Layout written: 5 bytes of coder properties, then the 8-byte
                        // uncompressed length, then the data; DecompressFileLZMA reads the same
                        // layout. A 1,000-byte file gets a 13-byte header.
                        coder.WriteCoderProperties(output);
                        // BitConverter uses machine byte order, little-endian on .NET Framework
                        // targets.
                        output.Write(BitConverter.GetBytes(input.Length), 0, 8);
                        coder.Code(input, output, input.Length, -1, null);
                        output.Flush();
                        output.Close();
                        return;
                    }
                }
            });
        }

        private static void DecompressFileLZMA(string inFile, string outFile)
        {
            Decoder coder = new Decoder();
            FileStream input = new FileStream(inFile, FileMode.Open);
            // Creating the output truncates the destination before decoding, so a failed decode
            // leaves it damaged; the caller then overwrites it with a plain copy.
            FileStream output = new FileStream(outFile, FileMode.Create);

            try
            {
                byte[] properties = new byte[5];
                input.Read(properties, 0, 5);
                byte[] lengthBytes = new byte[8];
                input.Read(lengthBytes, 0, 8);
                long length = BitConverter.ToInt64(lengthBytes, 0);
                coder.SetDecoderProperties(properties);
                // The decoder stops after the length read from the header.
                coder.Code(input, output, input.Length, length, null);
                return;
            }
            catch
            {
                // The exception is rethrown unchanged; finally still closes both streams.
                throw;
            }
            finally
            {
                output.Flush();
                output.Close();
                input.Close();
            }
        }
    }
}
