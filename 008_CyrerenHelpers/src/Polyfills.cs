using System.Data;

namespace Cyreren.Helpers;

public static class Polyfills
{
    /// <summary>
    /// Runs the command and returns the first column of the first row (null when there is none),
    /// opening the connection if needed. senha is the password the connection string was built
    /// with (DatabaseHelpers already put it there), so it is not applied again.
    /// </summary>
    public static object? RetornarValor(this IDbConnection conexao, string strComando, string senha)
    {
        if (conexao.State != ConnectionState.Open)
            conexao.Open();

        using IDbCommand comando = conexao.CreateCommand();
        comando.CommandText = strComando;
        return comando.ExecuteScalar();
    }
}
