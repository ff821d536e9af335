/*
 * Builds SQLite connection strings for the app databases and manages their encryption password,
 * which is always derived from the licence key by CriptografarSemVolta. BancoPossuiSenha and
 * GetConnectionString probe a file by opening it with and without the password and running a small
 * query. AplicaSenha encrypts a plain database and returns the string to use afterwards. Every
 * string built here targets SQLite 3 in WAL journal mode.
 */
using Dapper;
using Cyreren.Core.Criptografia;
using System;
using System.Data.SQLite;

namespace Cyreren.Core.Helpers
{
    public static class DatabaseHelpers
    {
        public static string GetSenhaBanco(string chaveLicenca)
        {
            return Criptografia.Criptografia.CriptografarSemVolta(chaveLicenca);
        }


        /// <summary>
        /// Returns false when an open without a password can read table Venda. Returns true when
        /// that open throws an SQLiteException and the open with the password then succeeds. If the
        /// second open also fails, its exception propagates, and any non-SQLite error from the
        /// first attempt is rethrown.
        /// </summary>
        public static bool BancoPossuiSenha(string caminhoBanco, string chaveLicenca)
        {
            void AbreBancoComSenha()
            {
                var senha = DatabaseHelpers.GetSenhaBanco(chaveLicenca);
                Valida(new SQLiteConnectionStringBuilder() { DataSource = caminhoBanco, Version = 3, Password = senha, JournalMode = SQLiteJournalModeEnum.Wal }.ToString());
            }

            void AbreBancoSemSenha()
            {
                Valida(new SQLiteConnectionStringBuilder() { DataSource = caminhoBanco, Version = 3, JournalMode = SQLiteJournalModeEnum.Wal }.ToString());
            }

            void Valida(string stringConexao)
            {
                var query = @"Select 'a' from Venda Limit 1";

                using (var conn = new SQLiteConnection(stringConexao))
                {
                    conn.Execute(query);
                }
            }

            try
            {
                AbreBancoSemSenha();
                return false;
            }
            catch (SQLiteException)
            {
                AbreBancoComSenha();
                return true;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public static string AplicaSenha(string caminhoBanco, string chaveLicenca)
        {
            void Valida()
            {
                if (string.IsNullOrWhiteSpace(caminhoBanco))
                    throw new ArgumentException("Caminho do banco obrigatório", nameof(caminhoBanco));

                if (string.IsNullOrWhiteSpace(chaveLicenca))
                    throw new ArgumentException("Licença de uso obrigatória", nameof(chaveLicenca));
            }

            void SetaSenha()
            {
                var senhaCriptografada = Criptografia.Criptografia.CriptografarSemVolta(chaveLicenca);

                // Uses the single-argument overload, which only returns a string for a file that
                // opens without a password. A file that is already encrypted therefore throws
                // here, before any rekey.
                var conn = new SQLiteConnection(GetConnectionString(caminhoBanco));
                conn.Open();
                // sqlite3mc does not rekey a plain database in WAL journal mode.
                conn.Execute("PRAGMA journal_mode=DELETE;");
                // Encrypts the file in place with the derived key. The string built below then
                // opens it with that password and WAL mode.
                conn.ChangePassword(senhaCriptografada);
                conn.Close();
            }


            string GetNovaConnectionString()
            {
                var senhaCriptografada = Criptografia.Criptografia.CriptografarSemVolta(chaveLicenca);

                return new SQLiteConnectionStringBuilder() { DataSource = caminhoBanco, Version = 3, Password = senhaCriptografada, JournalMode = SQLiteJournalModeEnum.Wal }.ToString();
            }

            Valida();
            SetaSenha();
            return GetNovaConnectionString();
        }

        /// <summary>
        /// Tries the derived password first, then no password, and returns the first string whose
        /// connection can read X_VERSAO. For example, a plain database fails the first test and
        /// gets the string without a password. Throws only when both tests fail.
        /// </summary>
        public static string GetConnectionString(string caminhoBanco, string chaveLicenca)
        {
            var senha = DatabaseHelpers.GetSenhaBanco(chaveLicenca);

            var stringConexaoBase = new SQLiteConnectionStringBuilder() { DataSource = caminhoBanco, Version = 3, Password = senha, JournalMode = SQLiteJournalModeEnum.Wal }.ToString();

            if (TestConnectionString(stringConexaoBase))
                return stringConexaoBase;

            var stringConexaoSemSenha = new SQLiteConnectionStringBuilder() { DataSource = caminhoBanco, Version = 3, JournalMode = SQLiteJournalModeEnum.Wal }.ToString();

            if (TestConnectionString(stringConexaoSemSenha))
                return stringConexaoSemSenha;

            throw new Exception("Não foi possível se conectar ao banco de dados");
        }



        public static string GetConnectionString(string caminhoBanco)
        {
            var stringConexaoSemSenha = new SQLiteConnectionStringBuilder() { DataSource = caminhoBanco, Version = 3, JournalMode = SQLiteJournalModeEnum.Wal }.ToString();

            if (TestConnectionString(stringConexaoSemSenha))
                return stringConexaoSemSenha;

            throw new Exception("Não foi possível se conectar ao banco de dados");
        }

        /// <summary>
        /// Every exception maps to false, whether it comes from a wrong password, a missing table
        /// or an unreadable file, so callers cannot tell the causes apart.
        /// </summary>
        private static bool TestConnectionString(string connectionString)
        {
            try
            {
                using (var conn = new SQLiteConnection(connectionString))
                {
                    conn.Execute("Select 'a' From X_VERSAO Limit 1;");
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Runs the same Venda probe as BancoPossuiSenha but lets the exception reach the caller.
        /// </summary>
        internal static void ValidaConexao(string stringConexao)
        {
            var query = @"Select 'a' from Venda Limit 1";

            using (var conn = new SQLiteConnection(stringConexao))
            {
                conn.Execute(query);
            }
        }
    }
}
