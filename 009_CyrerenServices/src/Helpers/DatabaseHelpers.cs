using System.Data;
using System.Data.SQLite;
using Dapper;

namespace Cyreren.Services.Helpers;

/// <summary>
/// Local SQLite databases are protected with a password derived from the licence key (SHA-256 hex).
/// A connection string is tried with that password first and without it second, so a file that
/// was never encrypted still opens. Methods taking "caminhoOuStringConexao" accept either a file
/// path or a full connection string (one with "=").
/// </summary>
public static class DatabaseHelpers
{
    public static string GetSenhaBanco(string chaveLicenca)
    {
        return CriptografiaHelpers.CriptografarSemVolta(chaveLicenca);
    }

    /// <summary>
    /// The hashed password is tried first and the plain string second; the first that can read
    /// X_VERSAO is returned.
    /// </summary>
    public static string GetConnectionString(string caminhoBanco, string chaveLicenca)
    {
        var cripto = new SQLiteConnectionStringBuilder
        {
            DataSource = caminhoBanco,
            Password = GetSenhaBanco(chaveLicenca)
        }.ToString();
        if (TestConnectionString(cripto))
            return cripto;

        var stringComum = GetStringConexaoSemSenha(caminhoBanco);
        if (TestConnectionString(stringComum))
            return stringComum;

        throw new Exception("Não foi possível se conectar ao banco de dados");
    }

    public static IDbConnection GetConnectionByConnectionString(string stringConexao, string chaveLicenca)
    {
        return new SQLiteConnection(stringConexao);
    }

    public static IDbConnection GetConnectionByFilePath(string caminhoBanco)
    {
        return new SQLiteConnection(GetStringConexaoSemSenha(caminhoBanco));
    }

    public static IDbConnection GetConnection(string caminhoOuStringConexao)
    {
        return EhStringConexao(caminhoOuStringConexao)
            ? new SQLiteConnection(caminhoOuStringConexao)
            : GetConnectionByFilePath(caminhoOuStringConexao);
    }

    public static IDbConnection GetConnection(string caminhoOuStringConexao, string chaveLicenca)
    {
        return EhStringConexao(caminhoOuStringConexao)
            ? GetConnectionByConnectionString(caminhoOuStringConexao, chaveLicenca)
            : new SQLiteConnection(GetConnectionString(caminhoOuStringConexao, chaveLicenca));
    }

    /// <summary>
    /// Sets the licence-derived password on the file and returns the connection string with it.
    /// </summary>
    public static string AplicaSenha(string caminhoBanco, string chaveLicenca)
    {
        if (string.IsNullOrWhiteSpace(caminhoBanco))
            throw new ArgumentException("Caminho do banco obrigatório", nameof(caminhoBanco));

        if (string.IsNullOrWhiteSpace(chaveLicenca))
            throw new ArgumentException("Licença de uso obrigatória", nameof(chaveLicenca));

        var senha = GetSenhaBanco(chaveLicenca);
        using (var connection = new SQLiteConnection(GetConnectionString(caminhoBanco, chaveLicenca)))
        {
            connection.Open();
            // sqlite3mc does not rekey a plain database in WAL journal mode.
            connection.Execute("PRAGMA journal_mode=DELETE;");
            connection.ChangePassword(senha);
        }

        return new SQLiteConnectionStringBuilder { DataSource = caminhoBanco, Password = senha }.ToString();
    }

    private static bool EhStringConexao(string valor)
    {
        return valor.Contains('=');
    }

    private static string GetStringConexaoSemSenha(string caminhoBanco)
    {
        return new SQLiteConnectionStringBuilder { DataSource = caminhoBanco }.ToString();
    }

    /// <summary>
    /// Success means the X_VERSAO table could be read; a missing table counts as a failed
    /// connection just like a wrong password.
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
        catch (Exception)
        {
            return false;
        }
    }
}
