/*
 * Runs the command-line entry point and the user-statistics client against a stub company API,
 * which is started as a separate dotnet process, with HOME and the API host variables redirected
 * into one temporary folder. The static constructor of Servidor sets that folder, the environment
 * and the stub's seed data before anything else reads them. Its instance constructor starts the
 * stub and waits for its port, and Dispose kills the stub and deletes the folder. Both test
 * classes share one Servidor through the collection. Parallelization is off for the assembly
 * because the environment and the stub's data folder belong to the whole process.
 */
using System.Data.SQLite;
using System.Diagnostics;
using System.Net.Sockets;
using Cyreren.Core.API;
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
    /// <summary>
    /// Origin passed to the stub's --urls and to the API host variables; the readiness loop below
    /// connects to the same port literal, so the two must change together.
    /// </summary>
    public const string Origem = "http://127.0.0.1:5119";
    /// <summary>
    /// A fresh folder per run. Every HOME-relative path, the stub's data and each test's working
    /// folder live under it, and Dispose removes it all.
    /// </summary>
    public static readonly string Pasta = Path.Combine(Path.GetTempPath(), "integrador-start-" + Guid.NewGuid().ToString("N"));
    private readonly Process _processo;

    /// <summary>
    /// Runs before the first use of Pasta or of an instance, which ExecucaoAutomaticaTests triggers
    /// through its field initializer. So the environment is already redirected when the code under
    /// test resolves AppData or the API hosts.
    /// </summary>
    static Servidor()
    {
        Directory.CreateDirectory(Path.Combine(Pasta, "crmapi"));
        Environment.SetEnvironmentVariable("HOME", Pasta);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Pasta, ".config"));
        Environment.SetEnvironmentVariable("CYREREN_CRM_API", Origem);
        Environment.SetEnvironmentVariable("CYREREN_ONLINE_MAPS_API", Origem);

        // One customer of the stand-in, with an administrator who used the programs twice in January.
        var cliente = Path.Combine(Pasta, "crmapi", "clientes", "chave-estatisticas");
        Directory.CreateDirectory(cliente);
        File.WriteAllText(Path.Combine(cliente, "cliente.json"), """{"ID":3,"RazaoSocial":"Cliente teste"}""");
        // The Acessos list has three entries: two fall inside the month that EstatisticasTests
        // queries and one falls before it, which is where that test's expected count of 2 comes
        // from.
        File.WriteAllText(Path.Combine(cliente, "usuarios.json"),
            """[{"ID":1,"Login":"adm@teste.example","Email":"adm@teste.example","Senha":"s","Nome":"Adm","Administrador":true,"Perfil":3,"Ativo":true,"Acessos":["2026-01-05T10:00:00Z","2026-01-20T15:30:00Z","2025-12-01T09:00:00Z"]}]""");
    }

    public Servidor()
    {
        // Walks up from the test binaries to the folder that holds the solution file. The stub is
        // then taken from its fixed Debug build output under that root.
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
        // Output and error are redirected, so they are drained with empty handlers to keep the
        // stub from blocking on a full pipe.
        _processo.OutputDataReceived += (_, _) => { };
        _processo.ErrorDataReceived += (_, _) => { };
        _processo.BeginOutputReadLine();
        _processo.BeginErrorReadLine();
        // Polls the port every 100 ms. The exception filter lets the SocketException escape after
        // 300 failed tries (about 30 seconds), or as soon as the stub has exited, so the fixture
        // fails instead of waiting forever.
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
        // Waits for the exit so the stub releases its files before the folder is deleted; a failed
        // delete is ignored.
        _processo.Kill();
        _processo.WaitForExit();
        _processo.Dispose();
        try { Directory.Delete(Pasta, true); } catch { }
    }
}

/// <summary>
/// Binds the name used by [Collection] to the fixture, so xUnit creates one Servidor for both test
/// classes and disposes it after the last test.
/// </summary>
[CollectionDefinition("Servidor")]
public class ColecaoServidor : ICollectionFixture<Servidor> { }

/// <summary>
/// The run without windows (Integrador.exe with arguments), as the scheduled task starts it. The
/// licence is checked first, so every run here stops behind it.
/// </summary>
[Collection("Servidor")]
public sealed class ExecucaoAutomaticaTests
{
    private const string Chave = "0f3a9c1e-teste-integrador";
    /// <summary>
    /// Each test instance gets its own subfolder, so databases and CSV files of different tests
    /// never collide.
    /// </summary>
    private readonly string _pasta = Path.Combine(Servidor.Pasta, Guid.NewGuid().ToString("N"));

    public ExecucaoAutomaticaTests()
    {
        Directory.CreateDirectory(_pasta);
    }

    /// <summary>
    /// Builds a path under the product folder of the redirected ApplicationData, where the program
    /// keeps its licence key, history and preferences.
    /// </summary>
    private static string AppData(params string[] partes) =>
        Path.Combine(new[] { Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cyreren" }.Concat(partes).ToArray());

    /// <summary>
    /// Returns 0 while no run has created the history database yet, so a test can compare counts
    /// before and after whatever order the tests run in.
    /// </summary>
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
        // Creates the sales database with a password derived from the key; the assertion below
        // opens it with that same password.
        BancoServices.CriaBancoSeNaoExistir(banco, Chave);
        var vendas = Path.Combine(_pasta, "vendas.csv");
        File.WriteAllText(vendas, "1;01/02/2024;Filial;Rep;Cliente;12345678000199;SP;Campinas;Rua A;Produto;10,5;2\n");

        // The key is refused, so the run is expected to return 1 without importing, record one
        // failed automatic history row and mail the address passed in -email-log.
        var codigo = await ExecucaoAutomatica.ExecutarAsync(new[] { "importar-arquivo", "-banco", banco, "-vendas", vendas, "-email-log", "alertas@cliente.example" });

        Assert.Equal(1, codigo);
        using (var conexao = new SQLiteConnection($"Data Source={banco};Version=3;Password={Cyreren.Core.Helpers.DatabaseHelpers.GetSenhaBanco(Chave)}"))
        {
            conexao.Open();
            using var comando = new SQLiteCommand("SELECT COUNT(*) FROM Venda", conexao);
            Assert.Equal(0L, Convert.ToInt64(comando.ExecuteScalar()));
        }

        using (var historico = new SQLiteConnection($"Data Source={AppData("Integrador", "historico.db")};Version=3;"))
        {
            historico.Open();
            // Filtered by database path because the history database is shared by every test in
            // the run.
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

        // The stub writes each e-mail as a JSON file; exactly one general integration error is
        // expected, naming the recipient and the sales file.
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

        // Without the leading mode the arguments are rejected with code 2, before anything reaches
        // the history.
        var codigo = await ExecucaoAutomatica.ExecutarAsync(new[] { "importar", "banco.db", "vendas.csv", "log.txt" });

        Assert.Equal(2, codigo);
        Assert.Equal(antes, RegistrosHistorico());
    }
}

/// <summary>
/// The usage statistics of the users screen (EstatisticasView), as the company API reports them.
/// </summary>
[Collection("Servidor")]
public sealed class EstatisticasTests
{
    [Fact]
    public async Task EstatisticasDoMesTrazemAcessosEUltimoAcessoDeCadaUsuario()
    {
        // Logs in against the stub to get the token the statistics call needs.
        var login = await UsuarioCliente.LoginAsync("adm@teste.example", "s");

        // Queries one calendar month, with the end given as the first day of the next month.
        var estatisticas = await UsuarioEstatisticasService.GetAll(login.Token, new DateTime(2026, 1, 1), new DateTime(2026, 2, 1));

        var adm = Assert.Single(estatisticas);
        Assert.Equal("Adm", adm.Nome);
        Assert.Equal("adm@teste.example", adm.Email);
        Assert.Equal(2, adm.Acessos);
        // The login itself is the last access.
        Assert.InRange(adm.UltimoAcesso, DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1));
        Assert.NotEqual("", adm.DescricaoUltimoAcesso);
    }
}
