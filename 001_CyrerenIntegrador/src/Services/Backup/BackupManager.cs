/*
 * Keeps zipped copies of a file in a backups folder under the integrator folder, each named after
 * a numeric id, and restores them by id. CreateBackup zips the source, moves it to "{id}.zip" and
 * then prunes the folder so it stays within 100 zips and 1,000,000,000 bytes, keeping the newest
 * first. Get and RestoreBackup find a backup by that file name.
 */
using System;
using System.IO;
using System.Linq;
using Cyreren.Core.Helpers;

namespace Cyreren.Integrador.Services.Backup
{
    public class BackupManager
    {
        private readonly string _directory;

        public BackupManager()
        {
            _directory = Path.Combine(PastasPadrao.GetPastaIntegrador(), "backups");
        }

        public string[] GetAll()
        {
            if (!Directory.Exists(_directory))
            {
                return new string[0];
            }

            return Directory.GetFiles(_directory);
        }

        public string Get(int id)
        {
            // Matches the file name case-insensitively, so "7.ZIP" is found for id 7; returns null
            // when nothing matches.
            return GetAll().FirstOrDefault(x => string.Equals(Path.GetFileName(x), $"{id}.zip", StringComparison.InvariantCultureIgnoreCase));
        }

        public string CreateBackup(string originalFilePath, int id)
        {
            if (!Directory.Exists(_directory))
            {
                Directory.CreateDirectory(_directory);
            }

            // Compacta e retorna o caminho ZIP
            string zipPath = CompactHelpers.CompactZipFile(originalFilePath, deleteFile: false);

            // Move para pasta definitiva com o nome esperado
            string destPath = Path.Combine(_directory, $"{id}.zip");
            // File.Move does not overwrite, so an existing backup with the same id makes this
            // throw before pruning runs.
            File.Move(zipPath, destPath);

            DeleteOldBackups();
            return destPath;
        }

        private void DeleteOldBackups()
        {
            const long MAX_TOTAL_SIZE_BYTES = 1000000000L;
            const int MAX_FILES = 100;

            string[] backupFiles = Directory.GetFiles(_directory);

            // Cria lista com informações dos arquivos
            var fileInfos = backupFiles
                .Where(f => Path.GetExtension(f) == ".zip")
                .Select(f => new FileInfo(f))
                .OrderByDescending(f => f.CreationTime) // Ordena do mais recente para o mais antigo
                .ToList();

            // Calcula o tamanho total acumulado e identifica arquivos a excluir
            long totalSize = 0;
            int fileCount = 0;
            var filesToDelete = new System.Collections.Generic.List<string>();

            foreach (var fileInfo in fileInfos)
            {
                // Files are visited newest first and the loop never stops early, so an oversized
                // file is deleted while a smaller, older one can still fit: with 900,000,000 bytes
                // kept, a 200,000,000-byte file is removed but a following 50,000,000-byte file is
                // kept. Once 100 files are kept, every older one is deleted.
                if (totalSize + fileInfo.Length > MAX_TOTAL_SIZE_BYTES || fileCount >= MAX_FILES)
                {
                    // Arquivo excede o limite, marca para exclusão
                    filesToDelete.Add(fileInfo.FullName);
                }
                else
                {
                    totalSize += fileInfo.Length;
                    fileCount++;
                }
            }

            // Exclui os arquivos que excederam o limite (mais antigos)
            foreach (string filePath in filesToDelete)
            {
                File.Delete(filePath);
            }
        }

        public void RestoreBackup(int id, string actualDatabasePath)
        {
            string backupFile = Get(id);
            // When Get finds nothing it returns null, File.Exists(null) is false, and the
            // exception message then carries no path.
            if (!File.Exists(backupFile))
            {
                throw new FileNotFoundException("Arquivo de backup não encontrado: " + backupFile);
            }
            CompactHelpers.DescompactZipFile(backupFile, actualDatabasePath);
        }
    }
}
