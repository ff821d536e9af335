/*
 * Turns a license key into the database password by hashing it with SHA-256, encrypts an existing
 * SQLite file with that password, and detects whether a file is encrypted by probing it.
 * Connection strings are chosen by trial. GetConnectionString tries the hashed password first and
 * then no password, and each probe runs a one-row query against a table, so a file without that
 * table fails the probe. AplicaSenha opens the file through the plain GetConnectionString before
 * rekeying, so it only works on a file that is still readable without a password. Dapper's Execute
 * opens the probe connections itself.
 */
using Dapper;
using System;
using System.Data;
using System.Data.SQLite;
using System.Security.Cryptography;

namespace SQLiteWrapper.Helpers
{
    public static class DatabaseHelpers
    {
        /// <summary>
        /// The password is the 64-character lowercase hex SHA-256 of the key, so the same key
        /// always gives the same password.
        /// </summary>
        public static string GetSenhaBanco(string chaveLicenca)
        {
            return CriptografiaHelpers.CriptografarSemVolta(chaveLicenca);
        }

        /// <summary>
        /// Returns a connection string for the newly encrypted file, with version 3, the hashed
        /// password and WAL journal mode.
        /// </summary>
        public static string AplicaSenha(string caminhoBanco, string chaveLicenca)
        {
            // Validation runs before rekeying, so a blank path or key throws ArgumentException
            // before the file is touched.
            ValidaParametros();
            TrocarSenhaDoBanco();
            return MontarStringConexao();
            #region LocalFunctions
            void ValidaParametros()
            {
                if (string.IsNullOrWhiteSpace(caminhoBanco))
                    throw new ArgumentException("Caminho do banco obrigatório", nameof(caminhoBanco));

                if (string.IsNullOrWhiteSpace(chaveLicenca))
                    throw new ArgumentException("Licença de uso obrigatória", nameof(chaveLicenca));
            }
            void TrocarSenhaDoBanco()
            {
                // Criptografia.Criptografia computes the same digest as GetSenhaBanco, so the new
                // password matches what GetConnectionString later tries.
                var senhaCript = Criptografia.Criptografia.CriptografarSemVolta(chaveLicenca);
                // The single-argument GetConnectionString throws if the file cannot be queried
                // without a password.
                using (var connection = new SQLiteConnection(GetConnectionString(caminhoBanco)))
                {
                    connection.Open();
                    // sqlite3mc does not rekey a plain database in WAL journal mode.
                    connection.Execute("PRAGMA journal_mode=DELETE;");
                    connection.ChangePassword(senhaCript);
                    connection.Close();
                }
            }
            // WAL is requested only in the returned string, after the rekey ran under DELETE mode.
            string MontarStringConexao()
            {
                var senhaCript = Criptografia.Criptografia.CriptografarSemVolta(chaveLicenca);
                return new SQLiteConnectionStringBuilder
                {
                    DataSource = caminhoBanco,
                    Version = 3,
                    Password = senhaCript,
                    JournalMode = SQLiteJournalModeEnum.Wal
                }.ToString();
            }
            #endregion

        }

        /// <summary>
        /// Returns false if the file opens and answers a query on Venda with no password.
        /// Otherwise, after a SQLiteException, it retries with the hashed key and returns true only
        /// if that succeeds. A failure of the retry propagates to the caller.
        /// </summary>
        public static bool BancoPossuiSenha(string caminhoBanco, string chaveLicenca)
        {
            try
            {
                TestarAbrirConexaoComBanco();
                return false;
            }
            catch (SQLiteException)
            {
                TesteConexaoComSenha();
                return true;
            }
            catch (Exception e)
            {
                throw e;
            }

            #region LocalFunction
            void TesteConexaoComSenha()
            {
                var senha = GetSenhaBanco(chaveLicenca);
                var connectionString =
                    new SQLiteConnectionStringBuilder
                    {
                        DataSource = caminhoBanco,
                        Password = senha
                    }.ToString();

                TestarAcessoBanco(connectionString);
            }
            void TestarAbrirConexaoComBanco()
            {
                var connectionString =
                    new SQLiteConnectionStringBuilder
                    {
                        DataSource = caminhoBanco,
                    }.ToString();

                TestarAcessoBanco(connectionString);
            }
            #endregion
        }

        public static IDbConnection GetConnection(string caminhoBanco, string chaveLicenca)
        {
            return new SQLiteConnection(GetConnectionString(caminhoBanco, chaveLicenca));
        }

        public static IDbConnection GetConnection(string stringConexao)
        {
            return new SQLiteConnection(stringConexao);
        }

        /// <summary>
        /// With the hashed password, an encrypted file that has X_VERSAO gives the encrypted
        /// string. A file that has not been rekeyed fails that probe, passes the plain one, and
        /// gives the plain string. Throws when neither probe succeeds.
        /// </summary>
        public static string GetConnectionString(string caminhoBanco, string chaveLicenca)
        {   
            var stringComSenha = DatabaseHelpers.GetSenhaBanco(chaveLicenca);
            var cripto = new SQLiteConnectionStringBuilder
            {
                DataSource = caminhoBanco,
                Password = stringComSenha
            }.ToString();
            if (TestConnectionString(cripto))
                return cripto;

            var stringComum = new SQLiteConnectionStringBuilder
            {
                DataSource = caminhoBanco
            }.ToString();
            if (TestConnectionString(stringComum))
                return stringComum;

            throw new Exception("Não foi possível se conectar ao banco de dados");
        }

        public static string GetConnectionString(string caminhoBanco)
        {
            var stringComum = new SQLiteConnectionStringBuilder
            {
                DataSource = caminhoBanco
            }.ToString();
            if (TestConnectionString(stringComum))
                return stringComum;

            throw new Exception("Não foi possível se conectar ao banco de dados");
        }

        /// <summary>
        /// Any exception, whether a wrong password, a missing file or a missing X_VERSAO table,
        /// counts as failure and is written to the console.
        /// </summary>
        private static bool TestConnectionString(string connectionString)
        {
            try
            {
                using (var db = new SQLiteConnection(connectionString))
                {
                    db.Execute("Select 'a' From X_VERSAO Limit 1;");
                    return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro ao abrir o banco: " + ex);
                return false;
            }
        }
        /// <summary>
        /// Unlike TestConnectionString, this probe lets exceptions propagate, which
        /// BancoPossuiSenha relies on to tell the cases apart.
        /// </summary>
        internal static void TestarAcessoBanco(string stringConexao)
        {
            string query = @"Select 'a' from Venda Limit 1";
            using (var db = new SQLiteConnection(stringConexao))
            {
                db.Execute(query);
            }
        }
    }
}
