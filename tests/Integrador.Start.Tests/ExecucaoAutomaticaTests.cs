using System.Data.SQLite;
using System.Diagnostics;
using System.Net.Sockets;
using Cyreren.Integrador;
using Cyreren.Integrador.Services;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Integrador.Start.Tests;

/// <summary>
/// AppData in a temporary HOME (read once by .NET, so one for all tests) and the stand-in company
/// API (stubs/CrmApi) on port 5119, which refuses every licence.
/// </summary>
public sealed class Servidor : IDisposable
{
    public const string Origem = "http://127.0.0.1:5119";
    public static readonly string Pasta = Path.Combine(Path.GetTempPath(), "integrador-start-" + Guid.NewGuid().ToString("N"));
    private readonly Process _processo;

    static Servidor()
    {
        Directory.CreateDirectory(Path.Combine(Pasta, "crmapi"));
        Environment.SetEnvironmentVariable("HOME", Pasta);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Pasta, ".config"));
        Environment.SetEnvironmentVariable("CYREREN_CRM_API", Origem);
        Environment.SetEnvironmentVariable("CYREREN_ONLINE_MAPS_API", Origem);
    }

    public Servidor()
    {
        var raiz = new DirectoryInfo(AppContext.BaseDirectory);
        while (!File.Exists(Path.Combine(raiz!.FullName, "Cyreren.sln")))
            raiz = raiz.Parent;
        var dll = Path.Combine(raiz.FullName, "stubs", "CrmApi", "bin", "Debug", "net10.0", "CrmApi.dll");
        _processo = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" --urls {Origem} --data \"{Path.Combine(Pasta, "crmapi")}\"")
        {
            UseShellExecute = false,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
        })!;
        _processo.OutputDataReceived += (_, _) => { };
        _processo.ErrorDataReceived += (_, _) => { };
        _processo.BeginOutputReadLine();
        _processo.BeginErrorReadLine();
        for (var i = 0; ; i++)
        {
            try
            {
                using var tcp = new TcpClient();
                tcp.Connect("127.0.0.1", 5119);
                break;
            }
            catch (SocketException) when (i < 300 && !_processo.HasExited)
            {
                Thread.Sleep(100);
            }
        }
    }

    public void Dispose()
    {
        _processo.Kill();
        _processo.WaitForExit();
        _processo.Dispose();
        try { Directory.Delete(Pasta, true); } catch { }
    }
}

/// <summary>
/// The run without windows (Integrador.exe with arguments), as the scheduled task starts it. The
/// licence is checked first, so every run here stops behind it.
/// </summary>
public sealed class ExecucaoAutomaticaTests : IClassFixture<Servidor>
{
    private const string Chave = "0f3a9c1e-teste-integrador";
    private readonly string _pasta = Path.Combine(Servidor.Pasta, Guid.NewGuid().ToString("N"));

    public ExecucaoAutomaticaTests()
    {
        Directory.CreateDirectory(_pasta);
    }

    private static string AppData(params string[] partes) =>
        Path.Combine(new[] { Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cyreren" }.Concat(partes).ToArray());

    private static long RegistrosHistorico()
    {
        if (!File.Exists(AppData("Integrador", "historico.db")))
            return 0;
        using var historico = new SQLiteConnection($"Data Source={AppData("Integrador", "historico.db")};Version=3;");
        historico.Open();
        using var comando = new SQLiteCommand("SELECT COUNT(*) FROM Historico", historico);
        return Convert.ToInt64(comando.ExecuteScalar());
    }

    [Fact]
    public async Task ImportacaoComLicencaRecusadaNaoImportaRegistraEEnviaOErro()
    {
        // The key the other Cyreren programs leave on this computer; the licence server refuses it.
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
            using var comando = new SQLiteCommand("SELECT Operacao, Automatico, Sucesso, MensagemErroGenerico, CaminhoArquivo FROM Historico WHERE CaminhoCompleto = @banco", historico);
            comando.Parameters.AddWithValue("@banco", banco);
            using var leitor = comando.ExecuteReader();
            Assert.True(leitor.Read());
            Assert.Equal("Adicionar vendas", leitor.GetString(0));
            Assert.True(leitor.GetBoolean(1));
            Assert.False(leitor.GetBoolean(2));
            Assert.Equal("Licença de uso não habilitada", leitor.GetString(3));
            Assert.Equal(vendas, leitor.GetString(4));
            Assert.False(leitor.Read());
        }

        var email = File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(Servidor.Pasta, "crmapi", "emails"), "*-errointegracaogeral-*.json")));
        Assert.Contains("alertas@cliente.example", email);
        Assert.Contains("vendas.csv", email);

        // The first run also leaves the preferences with the standard layout.
        Assert.True(File.Exists(AppData("Integrador", "preferencias.json")));
    }

    [Fact]
    public async Task ArgumentosInvalidosTerminamComCodigo2SemHistorico()
    {
        // The legacy form needs "1" or "2" first.
        var antes = RegistrosHistorico();

        var codigo = await ExecucaoAutomatica.ExecutarAsync(new[] { "importar", "banco.db", "vendas.csv", "log.txt" });

        Assert.Equal(2, codigo);
        Assert.Equal(antes, RegistrosHistorico());
    }
}
