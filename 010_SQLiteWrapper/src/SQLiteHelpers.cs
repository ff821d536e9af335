/*
 * Builds a version 3 SQLite connection string that uses the given password unchanged and not
 * hashed. It returns that connection unopened.
 */
using System.Data;
using System.Data.SQLite;

namespace SQLiteWrapper
{
    public static class SQLiteHelpers
    {
        public static IDbConnection GetConnection(string caminhoBanco, string senha)
        {
            var stringConexao = new SQLiteConnectionStringBuilder
            {
                DataSource = caminhoBanco,
                Version = 3,
                Password = senha,
            }.ToString();

            return new SQLiteConnection(stringConexao);
        }
    }
}
