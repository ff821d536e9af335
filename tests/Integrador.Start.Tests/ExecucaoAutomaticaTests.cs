using System.Data.SQLite;
using Cyreren.Integrador;
using Cyreren.Integrador.Services;
using Xunit;

namespace Integrador.Start.Tests;

/// <summary>
/// The run without windows (Integrador.exe with arguments), as the scheduled task starts it. The
/// licence is checked first; here no licence server answers, so every run stops behind it.
/// </summary>
public class ExecucaoAutomaticaTests : IDisposable
{
    private const string Chave = "0f3a9c1e-teste-integrador";
    private readonly string _pasta;

    public ExecucaoAutomaticaTests()
    {
        _pasta = Path.Combine(Path.GetTempPath(), "integrador-start-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(_pasta);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _pasta);
        Environment.SetEnvironmentVariable("HOME", _pasta);
        // Nothing listens on port 1: the licence and the error e-mail cannot reach a server.
        Environment.SetEnvironmentVariable("CYREREN_CRM_API", "http://127.0.0.1:1");
        Environment.SetEnvironmentVariable("CYREREN_ONLINE_MAPS_API", "http://127.0.0.1:1");
    }

    public void Dispose()
    {
        try { Directory.Delete(_pasta, true); } catch { }
    }

    private string AppData(params string[] partes) =>
        Path.Combine(new[] { Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cyreren" }.Concat(partes).ToArray());

    [Fact]
    public async Task ImportacaoSemLicencaValidaNaoImportaERegistraErroNoHistorico()
    {
        // A key on this computer, as the other Cyreren programs leave it, but no server to confirm it.
        Directory.CreateDirectory(AppData("Análises"));
        File.WriteAllText(AppData("Análises", "idCliente.lcs"), Chave);

        var banco = Path.Combine(_pasta, "vendas.db");
        BancoServices.CriaBancoSeNaoExistir(banco, Chave);
        var vendas = Path.Combine(_pasta, "vendas.csv");
        File.WriteAllText(vendas, "1;01/02/2024;Filial;Rep;Cliente;12345678000199;SP;Campinas;Rua A;Produto;10,5;2\n");

        var codigo = await ExecucaoAutomatica.ExecutarAsync(new[] { "importar-arquivo", "-banco", banco, "-vendas", vendas, "-email-log", "alertas@cliente.example" });

        Assert.Equal(1, codigo);
        using (var conexao = new SQLiteConnection($"Data Source={banco};Version=3;"))
        {
            conexao.Open();
            using var comando = new SQLiteCommand("SELECT COUNT(*) FROM Venda", conexao);
            Assert.Equal(0L, Convert.ToInt64(comando.ExecuteScalar()));
        }

        using (var historico = new SQLiteConnection($"Data Source={AppData("Integrador", "historico.db")};Version=3;"))
        {
            historico.Open();
            using var comando = new SQLiteCommand("SELECT Operacao, Automatico, Sucesso, MensagemErroGenerico, CaminhoArquivo FROM Historico", historico);
            using var leitor = comando.ExecuteReader();
            Assert.True(leitor.Read());
            Assert.Equal("Adicionar vendas", leitor.GetString(0));
            Assert.True(leitor.GetBoolean(1));
            Assert.False(leitor.GetBoolean(2));
            Assert.Contains("Licença", leitor.GetString(3));
            Assert.Equal(vendas, leitor.GetString(4));
            Assert.False(leitor.Read());
        }

        // The first run also leaves the preferences with the standard layout.
        Assert.True(File.Exists(AppData("Integrador", "preferencias.json")));
    }

    [Fact]
    public async Task ArgumentosInvalidosTerminamComCodigo2SemHistorico()
    {
        // The legacy form needs "1" or "2" first.
        var codigo = await ExecucaoAutomatica.ExecutarAsync(new[] { "importar", "banco.db", "vendas.csv", "log.txt" });

        Assert.Equal(2, codigo);
        Assert.False(File.Exists(AppData("Integrador", "historico.db")));
    }
}
