/*
 * Checks a local SQLite database file and then sends it to cloud storage. The file must exist, end
 * in .db, open with the password derived from the licence key, and have security enabled in
 * X_Seguranca. After these checks the customer ID is fetched from the CRM API. The file is
 * compressed to LZMA and then to a zip that takes the licence key as its password argument, and
 * the zip is uploaded as '<customerID>_v2'. Each stage logs its start, success or error, and
 * finish, and rethrows so the caller still sees the failure.
 */
using Dapper;
using Cyreren.Core.Helpers;
using Cyreren.Core.Services;
using Serilog;
using Serilog.Events;
using System;
using System.Data.Common;
using System.Data.SQLite;
using System.IO;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Services
{
    public static class CloudUploadServices
    {
        /// <summary>
        /// Validation runs in full before any network call or compression, so an invalid file fails
        /// without contacting the CRM or creating temporary files.
        /// </summary>
        public async static Task SendDatabaseAsync(string databaseFilePath, string licenceKey)
        {
            Log.Information("[Envia banco para a nuvem]: Iniciando");
            try
            {
                ValidateLocalFile(databaseFilePath, licenceKey);
                await UploadLocalFileAsync(databaseFilePath, licenceKey);
                Log.Information("[Envia banco para a nuvem]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                // The exception is logged here and rethrown unchanged, so callers receive the
                // original exception, including the messages raised by the checks.
                Log.Error(ex, "[Envia banco para a nuvem]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Envia banco para a nuvem]: Finalizado");
            }
        }

        static void ValidateLocalFile(string localFile, string licenceKey)
        {
            Log.Information("[Valida banco]: Iniciando...");
            try
            {
                // The checks run in this order because each relies on the previous one: the
                // extension test assumes the file exists, and both queries need a database that
                // opens.
                IfFileExists();
                CheckFileExtension();
                IsAValidDatabase();
                CheckIfSecurityIsEnabled();
                Log.Information("[Valida banco]: Validado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Valida banco]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Valida banco]: Finalizado");
            }
            void IfFileExists()
            {
                if (!File.Exists(localFile))
                {
                    throw new Exception($"Não foi possível encontrar o arquivo {localFile}.");
                }
            }
            void CheckFileExtension()
            {
                // Path.GetExtension keeps the dot, so 'Loja.DB' gives '.DB', which becomes 'db'
                // and passes; 'loja.db3' or a name with no extension fails.
                if (Path.GetExtension(localFile).Replace(".", "").ToLower() != "db")
                {
                    throw new Exception($"O arquivo '{localFile}' não é um banco de dados válido.");
                }
            }
            void IsAValidDatabase()
            {
                try
                {
                    // The licence key that identifies the customer also supplies the database
                    // password, so a file belonging to another licence fails to open here.
                    var senha = DatabaseHelpers.GetSenhaBanco(licenceKey);
                    var stringConexao = $"Data source={localFile};Version=3;Password={senha}";
                    using var conn = new SQLiteConnection(stringConexao);
                    var sql = "Select * From Cliente Limit 1";
                    // QueryFirst throws when Cliente has no rows, so an empty table is reported
                    // with the same message as a wrong password or a damaged file.
                    conn.QueryFirst<dynamic>(sql);
                }
                catch (Exception ex)
                {
                    // Any failure, including a password mismatch, is rewrapped so the user sees
                    // one message with the underlying detail appended.
                    throw new Exception($"O banco de dados {localFile} não está acessível, não é compatível com sua licença ou está corrompido.\n\nDetalhes: {ex.Message}");
                }
            }
            void CheckIfSecurityIsEnabled()
            {
                var senha = DatabaseHelpers.GetSenhaBanco(licenceKey);
                var stringConexao = $"Data source={localFile};Version=3;Password={senha}";
                bool securityIsEnabled = false;

                using (var conn = new SQLiteConnection(stringConexao))
                {
                    var sql = "Select Count(*) 'Conta' From X_Seguranca Where Seguranca_Habilitada = 1";
                    conn.Open();
                    using (var command = new SQLiteCommand(sql, conn))
                    {
                        DbDataReader reader = command.ExecuteReader();
                        if (reader.Read())
                        {
                            // The count is compared as text and accepts '1' or 'True'; when no row
                            // is read, the flag stays false.
                            securityIsEnabled = reader["Conta"].ToString() == "1" || reader["Conta"].ToString() == "True";
                        }
                        reader.Close();
                    }
                    conn.Close();

                    // When security is not enabled, the database is rejected here, before any
                    // compression or upload starts.
                    if (!securityIsEnabled)
                    {
                        throw new Exception("O Cyreren não pode sincronizar um banco de dados sem senha.\nAcesse o Cyreren Integrador e habilite a segurança.");
                    }
                }
            }
        }

        private async static Task UploadLocalFileAsync(string databaseFile, string licenceKey)
        {
            // The customer ID is fetched before compression, so an unknown licence or a CRM
            // failure stops the upload before any temporary file exists.
            var customerID = await GetCustomerID(licenceKey);
            var localFile = await CompactDatabaseWithPassword(databaseFile, licenceKey);
            // The cloud name depends only on the customer; for example, ID 42 gives '42_v2', so
            // every upload for that customer uses the same name.
            string newFilename = customerID.ToString() + "_v2";

            try
            {
                await UploadZipFileToCloudAsync(localFile, newFilename);
            }
            finally
            {
                // The zip is removed whether or not the upload succeeded.
                File.Delete(localFile);
            }
        }

        private async static Task<int> GetCustomerID(string customerKey) => await CrmApiServices.GetIdFromKeyLicenceAsync(customerKey);

        private async static Task<string> CompactDatabaseWithPassword(string localFile, string password)
        {
            Log.Information("[Compacta banco]: Iniciando...");
            try
            {
                // Compression takes two passes: LZMA produces an intermediate file, which is then
                // zipped.
                var lzmaFile = await CompactHelpers.CompactLZMAFile(localFile);
                var zipFile = CompactHelpers.CompactZipFile(lzmaFile, password, true);
                // The LZMA intermediate is deleted once the zip exists; only the zip path is
                // returned, and the caller deletes that file.
                File.Delete(lzmaFile);
                Log.Information("[Compacta banco]: Compactado com sucesso");
                return zipFile;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Compacta banco]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Compacta banco]: Concluído");
            }
        }

        private async static Task UploadZipFileToCloudAsync(string localFile, string newFileName)
        {
            Log.Information("[Upload para a nuvem]: Iniciando...");
            try
            {
                await AzureServices.SendFileAsync(localFile, newFileName);
                Log.Information("[Upload para a nuvem]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Upload para a nuvem]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Upload para a nuvem]: Finalizado");
            }
        }
    }
}
