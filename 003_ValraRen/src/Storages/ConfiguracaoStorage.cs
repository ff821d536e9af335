using System.IO;
using Cyreren.Services;
using Microsoft.Data.Sqlite;
using ValraRen.Helpers.Configuracao;

namespace ValraRen.Storages;

/// <summary>
/// The program's settings (config.db in the maps folder), opened once. A first start finds no file:
/// an empty one with the T_CONFIG table is made, so every setting reads as unset (first access).
/// </summary>
public static class ConfiguracaoStorage
{
    private static Configuracao? _configuracao;

    public static string GetCaminhoConfiguracao() => Path.Combine(PastasPadrao.GetPastaMapas(), "config.db");

    public static Configuracao GetConfiguracao()
    {
        if (_configuracao != null)
            return _configuracao;

        var caminho = GetCaminhoConfiguracao();
        if (!File.Exists(caminho))
        {
            Directory.CreateDirectory(Path.GetDirectoryName(caminho)!);
            using var conexao = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = caminho }.ToString());
            conexao.Open();
            using var comando = conexao.CreateCommand();
            comando.CommandText = "CREATE TABLE IF NOT EXISTS T_CONFIG (NM_CAMPO TEXT PRIMARY KEY, NM_VALOR TEXT)";
            comando.ExecuteNonQuery();
        }

        _configuracao = new Configuracao(caminho);
        return _configuracao;
    }
}
