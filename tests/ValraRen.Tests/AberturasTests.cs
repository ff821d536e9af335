/*
 * Tests the AberturasEPerdas services and view models on the sample sales file. It covers openings
 * counted per representative and month, customers opened in a half-year, cities opened in a
 * period, recovered customers, and the per-customer activity history with search. Tests that need
 * activity thresholds load through CarregaComPreferencias, which registers preferences in
 * AppContainer before loading and then selects 2024 up to 20 December.
 */
using Autofac;
using Cyreren.Helpers.Datas;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cidade;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente;
using ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade.Visualizacoes;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using Representante = ValraRen.Model.Elemento.Representante;

namespace ValraRen.Tests;

/// <summary>
/// The customer-opening and activity figures of the AberturasEPerdas modules on the BancoVendas
/// file (first purchases: Alfa, Beta and Epsilon in January 2024, Zeta in February, Gama in
/// December; one representative, one city).
/// </summary>
public class AberturasTests
{
    private static Task<Database> Carrega() => Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);

    /// <summary>
    /// The activity reports read the user's preferences through the container, as the program does
    /// (the same thresholds as AnaliseTests: inactive after 6 months, almost inactive after 3).
    /// </summary>
    private static async Task<Database> CarregaComPreferencias()
    {
        // A folder unique to this call keeps preferences saved by other tests from being read.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), $"valra-{Guid.NewGuid():N}"));
        var preferencias = Preferencias.LoadPreferencias();
        preferencias.Atividade_MesesInativo = 6;
        preferencias.Atividade_MesesQuaseInativo = 3;
        // Registers this preferences object, so the reports that resolve IPreferencias from the
        // container get these thresholds.
        AppContainer.Build(builder => builder.RegisterInstance<IPreferencias>(preferencias));
        var db = await Carrega();
        // The selected period decides what the dashboards count as inside the period.
        await db.AplicaPeriodoAsync(new Periodo(new DateOnly(2024, 1, 1), new DateOnly(2024, 12, 20)));
        return db;
    }

    [Fact]
    public async Task AberturasPorRepresentanteEMes()
    {
        var db = await Carrega();

        var aberturas = AberturaClientesServices.GetHistoricoDeAberturasPorElemento(new Representante(db), db, eTipoSelecao.Mes).ToList();

        Assert.All(aberturas, x => Assert.Equal(1, x.Entidade.ID));
        // There are five first purchases: three in January, one in February and one in December,
        // all under representative 1.
        Assert.Equal([(1, 3), (2, 1), (12, 1)], aberturas.OrderBy(x => x.Periodo.Inicial).Select(x => (x.Periodo.Inicial.Month, x.Aberturas)));
    }

    [Fact]
    public async Task ClientesAbertosNoSemestrePorRepresentante()
    {
        var db = await Carrega();

        var porEntidade = AberturaClientesServices.GetClientesAbertosPorEntidade(new Representante(db), db, new Periodo(new DateOnly(2024, 1, 1), new DateOnly(2024, 6, 30)));

        var clientes = Assert.Single(porEntidade).Value;
        Assert.Equal(["Alfa", "Beta", "Epsilon", "Zeta"], clientes.Select(c => c.Cliente.Nome).Order());
        // UltimaVenda is 1 August, outside the half-year asked for, so it is the last sale overall
        // and not the last one inside the period.
        Assert.Equal(new DateOnly(2024, 8, 1), clientes.Single(c => c.Cliente.Nome == "Zeta").UltimaVenda.Emissao);
    }

    [Fact]
    public async Task CidadesAbertasPerdidasERecuperadasNoPeriodo()
    {
        var db = await CarregaComPreferencias();

        var vm = new DashboardAtividadeCidadeViewModel(db);
        await vm.Load();
        Assert.Equal(["Campinas"], vm.CidadesAbertasPeriodo.Select(c => c.Nome));
        Assert.Empty(vm.CidadesPerdidasPeriodo);

        // Opened before December: not opened in it.
        await db.AplicaPeriodoAsync(new Periodo(new DateOnly(2024, 12, 1), new DateOnly(2024, 12, 20)));
        await vm.Load();
        Assert.Empty(vm.CidadesAbertasPeriodo);
    }

    [Fact]
    public async Task ClientesRecuperadosNoPeriodo()
    {
        var db = await CarregaComPreferencias();
        // Epsilon is inactive on 31 July (last sale in January) and buys again on 1 November.
        await db.AplicaPeriodoAsync(new Periodo(new DateOnly(2024, 8, 1), new DateOnly(2024, 12, 20)));

        var vm = new DashboardAtividadeClienteViewModel(db);
        await vm.Load(CancellationToken.None);

        // Only a customer that went inactive and then bought again inside August to 20 December
        // counts as recovered.
        Assert.Equal(["Epsilon"], vm.ClientesRecuperadosPeriodo.Select(c => c.Nome));
    }

    [Fact]
    public async Task HistoricoDeClientesEBusca()
    {
        var db = await CarregaComPreferencias();
        var relatorio = new HistoricoAtividadeCliente();

        await relatorio.AtualizaAsync(db, new Progress<double>(), CancellationToken.None);
        // The search text is lower case while the name is Beta, so the match does not depend on
        // case.
        relatorio.AtualizaVisiveis("beta");

        // Beta first bought on 15 January and last on 15 February. Three months later (15 May) it
        // is almost inactive, and six months later (15 August) it is inactive, following the
        // thresholds set in CarregaComPreferencias.
        Assert.Equal([(new DateOnly(2024, 1, 15), eTipoAtividade.Novo), (new DateOnly(2024, 5, 15), eTipoAtividade.QuaseInativo), (new DateOnly(2024, 8, 15), eTipoAtividade.Inativo)],
                     relatorio.ItemsVisiveis.OrderBy(x => x.Data).Select(x => (x.Data, x.Tipo)));
        Assert.Equal("Parou de comprar", relatorio.ItemsVisiveis.Last().Status);
    }
}
