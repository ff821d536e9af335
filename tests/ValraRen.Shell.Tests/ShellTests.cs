/*
 * Tests shell-level parts of ValraRen on the sample file from BancoVendas.Cria. They cover the
 * filter list with per-entity totals, the separate database copy each tab gets from
 * VirtualDatabaseStorage, and the first-run configuration saved and read back under a temporary
 * XDG_CONFIG_HOME. They also cover replacing the licence file while a stubs/CrmApi process started
 * by IniciaCrmApi answers the licence check.
 */
using System.Diagnostics;
using System.Net.Sockets;
using Cyreren.Services;
using Cyreren.Services.Licenciamento;
using Cyreren.Services.Model;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Tests;
using ValraRen.Views.Filtros;

namespace ValraRen.Shell.Tests;

public class ShellTests
{
    private static Task<Database> CarregaBanco() => Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);

    [Fact]
    public async Task FiltrosListaTodosOsClientesComTotaisDoBancoFiltrado()
    {
        var db = await CarregaBanco();
        await db.AdicionaFiltrosAsync([new Filtro(eTipo.Cliente, 2, "Alfa Rio")]);

        var itens = FiltroItem.GetEntidadeLista(db, eTipo.Cliente).ToList();

        // The type's own filter does not narrow its list; only Alfa Rio's sale is in the data.
        Assert.Equal(["Alfa Rio", "Alfa", "Beta"], itens.Select(i => i.Entidade.Nome));
        Assert.Equal([true, false, false], itens.Select(i => i.Selecionado));
        Assert.Equal(30m, itens[0].ValorTotal);
        Assert.Equal(1, itens[0].QuantidadeClientes);
        // Alfa stays in the list with a zero total, because its sales are filtered out of the
        // data.
        Assert.Equal(0m, itens[1].ValorTotal);
        Assert.Equal("Niteroi - RJ. CNPJ: 111111110002", itens[0].Observacoes);
    }

    [Fact]
    public async Task CadaAbaRecebeSuaCopiaDoBanco()
    {
        // Before SetDatabase there is no main database to copy, so creating a tab database throws.
        await Assert.ThrowsAsync<InvalidOperationException>(VirtualDatabaseStorage.CreateNewDatabase);

        var principal = await CarregaBanco();
        VirtualDatabaseStorage.SetDatabase(principal);
        var aba = await VirtualDatabaseStorage.CreateNewDatabase();
        await aba.AdicionaFiltrosAsync([new Filtro(eTipo.Cliente, 3, "Beta")]);

        Assert.NotSame(principal, aba);
        // The filter added on the tab stays on the tab: principal keeps no filters and all three
        // customers.
        Assert.Single(aba.Filtros);
        Assert.Empty(principal.Filtros);
        Assert.Equal(3, principal.Clientes.Count());
        VirtualDatabaseStorage.RemoverDatabase(aba);
    }

    [Fact]
    public void PrimeiroInicioCriaAsConfiguracoesEGuardaAEscolha()
    {
        // A new, empty config folder makes GetConfiguracao see a first start.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateTempSubdirectory("valra-config-").FullName);

        var configuracao = ConfiguracaoStorage.GetConfiguracao();
        Assert.True(configuracao.PrimeiroAcesso);
        Assert.False(configuracao.BancoDemo);

        configuracao.PrimeiroAcesso = false;
        configuracao.BancoDemo = true;
        configuracao.SalvaPropriedades();

        // A new Configuracao read from the saved path shows the values reached the disk, not only
        // the object in memory.
        var relida = new ValraRen.Helpers.Configuracao.Configuracao(ConfiguracaoStorage.GetCaminhoConfiguracao());
        Assert.False(relida.PrimeiroAcesso);
        Assert.True(relida.BancoDemo);
    }

    [Fact]
    public async Task NovaLicencaRecusadaPeloServidorNaoValida()
    {
        const string origem = "http://127.0.0.1:5110";
        var home = Directory.CreateTempSubdirectory("valra-shell-").FullName;
        var dados = Directory.CreateTempSubdirectory("valra-crm-").FullName;
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home);
        // This points the licence check at the server started below on the same origin.
        Environment.SetEnvironmentVariable("CYREREN_CRM_API", origem);
        Directory.CreateDirectory(PastasPadrao.GetPastaMapas());
        File.WriteAllText(Path.Combine(PastasPadrao.GetPastaMapas(), "idCliente.lcs"), "CHAVE-ANTIGA");
        var novaLicenca = Path.Combine(home, "nova.lcs");
        File.WriteAllText(novaLicenca, "CHAVE-NOVA");

        using var servidor = IniciaCrmApi(origem, dados);
        try
        {
            // The new key is copied in, and the old one is kept as idCliente_antiga.lcs, even
            // though the server does not validate the new key, as the asserts below check.
            var licenca = await LicencaStorage.SetNovaLicencaAsyc(novaLicenca);

            Assert.NotEqual(eStatusLicenca.Valida, licenca.StatusLicenca);
            Assert.Equal("CHAVE-NOVA", File.ReadAllText(Path.Combine(PastasPadrao.GetPastaMapas(), "idCliente.lcs")));
            Assert.Equal("CHAVE-ANTIGA", File.ReadAllText(Path.Combine(PastasPadrao.GetPastaMapas(), "idCliente_antiga.lcs")));
        }
        finally
        {
            // Stopping the server in finally means a failed assert does not leave the process
            // holding port 5110.
            servidor.Kill();
            servidor.WaitForExit();
        }
    }

    /// <summary>
    /// Starts stubs/CrmApi (built beside this project) on the given origin.
    /// </summary>
    private static Process IniciaCrmApi(string origem, string dados)
    {
        // Trimming the trailing slash makes Parent the configuration folder, whose name selects
        // the CrmApi build of the same configuration.
        var baseDir = new DirectoryInfo(AppContext.BaseDirectory.TrimEnd('/'));
        var raiz = baseDir;
        while (!File.Exists(Path.Combine(raiz.FullName, "Cyreren.sln"))) raiz = raiz.Parent!;
        var dll = Path.Combine(raiz.FullName, "stubs", "CrmApi", "bin", baseDir.Parent!.Name, "net10.0", "CrmApi.dll");
        var servidor = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" --urls {origem} --data \"{dados}\"")
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
        })!;
        servidor.BeginOutputReadLine();
        servidor.BeginErrorReadLine();
        var porta = new Uri(origem).Port;
        // Polls the port up to 100 times, 100 ms apart (about ten seconds), and returns as soon as
        // a TCP connect succeeds.
        for (var i = 0; i < 100; i++)
        {
            try { using var c = new TcpClient("127.0.0.1", porta); return servidor; }
            catch (SocketException) { Thread.Sleep(100); }
        }
        throw new Exception("stubs/CrmApi did not start");
    }
}
