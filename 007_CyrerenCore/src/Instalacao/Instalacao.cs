using Dapper;
using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;

namespace Cyreren.Core.Instalacao
{
    /// <summary>
    /// Refreshes the user's roaming program folder from the shared machine folder after a version
    /// change.
    /// </summary>
    public sealed class Instalacao
    {
        /// <summary>
        /// Copia os arquivos para a pasta de localidade dos usuários (Usuário/AppData/Roaming/Cyreren),
        /// à primeira utilização da nova versão. Mantém os bancos de dados, altera somente as configurações.db
        /// </summary>
        public static void CopiaArquivosPrimeiraUtilizacao(Version versaoInstalada, Version novaVersao)
        {
            // Runs only when the versions differ, so an unchanged version copies nothing and
            // leaves the config databases untouched.
            if (!novaVersao.Equals(versaoInstalada))
            {
                //Pasta com arquivos na versão x
                var pasta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Cyreren");

                //Pasta usuário
                var pastaUsuario = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cyreren");

                // Arquivos que não devem ser substituídos
                var arquivosNaoSubstituir = new string[]
                {
                    System.IO.Path.Combine(pastaUsuario, @"Análises\config.db"),
                    System.IO.Path.Combine(pastaUsuario, @"Análises\idCliente.lcs"),
                    System.IO.Path.Combine(pastaUsuario, @"Análises\log.txt"),

                    System.IO.Path.Combine(pastaUsuario, @"Integrador\Acesso.txt"),
                    System.IO.Path.Combine(pastaUsuario, @"Integrador\Log.txt"),
                    System.IO.Path.Combine(pastaUsuario, @"Integrador\NewLayoutCSV.txt"),
                    System.IO.Path.Combine(pastaUsuario, @"Integrador\NewLayoutTXT.txt"),
                    System.IO.Path.Combine(pastaUsuario, @"Integrador\NewLayoutXLS.txt"),
                    System.IO.Path.Combine(pastaUsuario, @"Integrador\historico.db"),

                    System.IO.Path.Combine(pastaUsuario, @"Mapas\config.db"),
                    System.IO.Path.Combine(pastaUsuario, @"Mapas\idCliente.lcs"),
                    System.IO.Path.Combine(pastaUsuario, @"Mapas\log.txt")
                };

                //Realiza a cópia dos arquivos da pasta comum para a pasta do usuário, sem substituir os arquivos de banco de dados
                DirectoryCopy(pasta, pastaUsuario, true, arquivosNaoSubstituir);

                //Realiza a atualização dos arquivos de configuração, resetando as aberturas e atualizando a versão
                // com a versão atual do software
                AtualizaConfig(Path.Combine(pastaUsuario, "Análises", "config.db"), novaVersao);
                // Each config.db must already exist with a T_CONFIG table; these files are kept by
                // the copy only when present in the user folder.
                AtualizaConfig(Path.Combine(pastaUsuario, "Mapas", "config.db"), novaVersao);
            }
        }

        /// <summary>
        /// Recursive copy that overwrites every file except those listed in filesToNotReplace that
        /// already exist at the destination.
        /// </summary>
        private static void DirectoryCopy(string sourceDirName, string destDirName, bool copySubDirs, string[] filesToNotReplace)
        {
            // Get the subdirectories for the specified directory.
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);
            // Throws if the source folder does not exist.
            DirectoryInfo[] dirs = dir.GetDirectories();

            if (!Directory.Exists(destDirName))
            {
                Directory.CreateDirectory(destDirName);
            }

            // Get the files in the directory and copy them to the new location.
            foreach (FileInfo file in dir.GetFiles())
            {
                string temppath = System.IO.Path.Combine(destDirName, file.Name);

                // Comparison is an exact string match, so the list entries must be built the same
                // way as these combined paths; a listed file that is missing is still copied.
                if (filesToNotReplace.Contains(temppath) && System.IO.File.Exists(temppath))
                    continue;

                file.CopyTo(temppath, true);
            }

            // If copying subdirectories, copy them and their contents to new location.
            if (copySubDirs)
            {
                foreach (DirectoryInfo subdir in dirs)
                {
                    string temppath = Path.Combine(destDirName, subdir.Name);
                    DirectoryCopy(subdir.FullName, temppath, copySubDirs, filesToNotReplace);
                }
            }
        }

        /// <summary>
        /// Reseta as aberturas e atualiza a versão do configurações.db
        /// </summary>
        /// <param name="caminhoArquivo">Caminho do arquivo de configurações</param>
        /// <param name="novaVersao">Versão a ser atualizada</param>
        private static void AtualizaConfig (string caminhoArquivo, Version novaVersao)
        {
            // The three statements run in one Execute call, so the reset of Aberturas to '0' and
            // the new Versao are written together.
            using (var conn = new SQLiteConnection($"DATA SOURCE={caminhoArquivo};VERSION=3;"))
            {
                var query = @"DELETE FROM T_CONFIG WHERE NM_CAMPO IN ('Aberturas', 'Versao');
                    INSERT INTO T_CONFIG(NM_CAMPO, NM_VALOR) VALUES ('Aberturas', '0');
                    INSERT INTO T_CONFIG(NM_CAMPO, NM_VALOR) VALUES('Versao', @novaVersao);";

                conn.Execute(query, new { novaVersao = novaVersao.ToString() });
            }
        }
    }
}
