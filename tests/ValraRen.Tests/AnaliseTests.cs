/*
 * Checks the analyses against fixed figures of the sample file: half-year totals and KPIs, RFV
 * ratings, the monthly forecast, purchase frequency, loss chance, activity status on the last sale
 * date and the activity history. Configuracoes holds the thresholds passed directly to the
 * services. The loss-chance test registers the same thresholds in AppContainer instead, because
 * that service reads them from the container.
 */
using ValraRen.Model;
using ValraRen.Model.Elemento;
using Autofac;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using static ValraRen.Services.ChanceDePerdaServices;
using Cliente = ValraRen.Model.Elemento.Cliente;
using Mes = Cyreren.Helpers.Datas.Mes;

namespace ValraRen.Tests;

/// <summary>
/// The analyses of 003 on a sales file made by BancoVendas and loaded by 006, as the program
/// loads it. The file's last sale is 2024-12-20.
/// </summary>
public class AnaliseTests
{
    private static readonly DateOnly Fim = new(2024, 12, 20);

    /// <summary>
    /// Customers are inactive after 6 months without buying, almost inactive after 3, and new for
    /// their first 2 months; these limits decide the statuses asserted below.
    /// </summary>
    private static readonly ConfiguracoesAtividade Configuracoes = new()
    {
        MesesParaSeTornarInativo = 6,
        MesesParaSeTornarQuaseInativo = 3,
        MesesConsideradoNovo = 2
    };

    private static Task<Database> Carrega() => Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);

    [Fact]
    public async Task TotaisEKpisDoPrimeiroSemestre()
    {
        var db = await Carrega();
        DateOnly inicio = new(2024, 1, 1), fim = new(2024, 6, 30);

        Assert.Equal(1010d, new Valor(db).GetTotal(inicio, fim));
        Assert.Equal(8d, new Pedido(db).GetTotal(inicio, fim));
        // TicketMedio 126.25 is 1010 / 8, the two totals above, and PrecoMedio is exactly half of
        // that.
        Assert.Equal(126.25m, CalculadoraKPI.TicketMedio(db, inicio, fim));
        Assert.Equal(63.125m, CalculadoraKPI.PrecoMedio(db, inicio, fim));
        Assert.Equal(0.25f, CalculadoraKPI.Margem(db, inicio, fim));
        Assert.Equal(1d, CalculadoraKPI.SKUsPorPedido(db, inicio, fim));
    }

    [Fact]
    public async Task AvaliacaoRfvDaNotaPelaUltimaCompra()
    {
        var db = await Carrega();

        Assert.Equal(Nota.CincoEstrelas, AvaliacaoRFVService.GetFromCliente(1, db, Configuracoes).NotaAtividade);
        Assert.Equal(Nota.UmaEstrela, AvaliacaoRFVService.GetFromCliente(2, db, Configuracoes).NotaAtividade);
    }

    [Fact]
    public async Task PrevisaoSimplesDoMesUsaOMesAnterior()
    {
        var db = await Carrega();
        var dezembro = new Mes(12, 2024).GetPeriodoFromData(Fim, db.PeriodoPermitido);

        var (previsao, tipo) = await PrevisaoServices.GetPrevisaoAsync(dezembro, 150m, new Valor(db), db);

        // November sold 420; the file is too old for the smart forecast.
        Assert.Equal(eTipoPrevisao.Simples, tipo);
        Assert.Equal(420m, previsao);
    }

    [Fact]
    public async Task FrequenciaDeCompraEmDias()
    {
        var db = await Carrega();

        var alfa = FrequenciaService.GetFrequenciaCompraClientesEmDias(db, null).Single(x => x.ClienteID == 1);

        // 345 days from the first to the last purchase, over eight purchase days.
        Assert.Equal(8, alfa.Dias);
        // The frequency divides the span by the seven gaps between eight purchase days: 345 / 7 ≈
        // 49.29, compared to six decimals.
        Assert.Equal(345d / 7, alfa.Frequencia, 6);
    }

    [Fact]
    public async Task AvaliacaoRfvDeClienteQueNuncaComprou()
    {
        var db = await Carrega();

        // Delta never bought: no rating instead of a failure.
        Assert.Equal(Nota.ZeroEstrelas, AvaliacaoRFVService.GetFromCliente(4, db, Configuracoes).NotaAtividade);
    }

    [Fact]
    public async Task KpisDeUmPeriodoSemVendasEMediaComFracao()
    {
        var db = await Carrega();
        DateOnly inicio = new(2023, 1, 1), fim = new(2023, 12, 31);

        // A year with no sales gives 0 instead of failing.
        Assert.Equal(0d, CalculadoraKPI.PedidosPorDiaDaSemana(db, inicio, fim));
        Assert.Equal(0d, CalculadoraKPI.TempoDeVidaMedioPorCliente(db, inicio, fim));
        // The fraction is kept: 7 orders over 2 customers gives 3.5, not 3.
        Assert.Equal(3.5m, CalculadoraKPI.PedidosPorCliente(7, 2));
    }

    [Fact]
    public async Task FrequenciaDeClienteDeUmSoDiaDeCompra()
    {
        var db = await Carrega();

        // Gama bought on a single day: no gap between purchases, so the frequency is 0.
        var gama = FrequenciaService.GetFrequenciaCompraClientesEmDias(db, null).Single(x => x.ClienteID == 3);

        Assert.Equal(1, gama.Dias);
        Assert.Equal(0d, gama.Frequencia);
    }

    [Fact]
    public async Task ChanceDePerdaDeClienteNovoEInativo()
    {
        // The chance reads the user's preferences through the container, as the program does.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), $"valra-{Guid.NewGuid():N}"));
        var preferencias = Preferencias.LoadPreferencias();
        preferencias.Atividade_MesesInativo = 6;
        preferencias.Atividade_MesesQuaseInativo = 3;
        AppContainer.Build(builder => builder.RegisterInstance<IPreferencias>(preferencias));
        var db = await Carrega();

        // The result is keyed by customer ID, so chances[2] is customer 2, not the third entry.
        var chances = GetClientesChancePerda([1, 2, 3, 6], db);

        // A customer past the inactive limit has no chance to compute.
        Assert.Null(chances[2].Percentual);
        Assert.Contains(ChancePerdaMotivo.ClienteNovo, chances[3].Motivos);
        // Customer 6, almost inactive on the last date, gets a higher chance than customer 1, who
        // is active.
        Assert.True(chances[6].Percentual > chances[1].Percentual);
    }

    [Fact]
    public async Task StatusDeAtividadeDosClientesNaData()
    {
        var db = await Carrega();

        // Statuses are taken on Fim. Customer 3 first bought within the 2-month window and is new,
        // and customer 4 has no purchase at all.
        var atividade = AtividadeService.GetAtividadeNaData(new Cliente(db), Fim, db.PeriodoSelecionado, db.PeriodoPermitido, Configuracoes, false)
            .ToDictionary(x => x.ElementoID, x => x.TipoAtividade);

        Assert.Equal(eTipoAtividade.Ativo, atividade[1]);
        Assert.Equal(eTipoAtividade.Inativo, atividade[2]);
        Assert.Equal(eTipoAtividade.Novo, atividade[3]);
        Assert.Equal(eTipoAtividade.NaoComprou, atividade[4]);
        // Customer 5 went inactive on 5 July and bought again on 1 November, so it counts as
        // recovered.
        Assert.Equal(eTipoAtividade.Recuperado, atividade[5]);
        Assert.Equal(eTipoAtividade.QuaseInativo, atividade[6]);
    }

    [Fact]
    public async Task HistoricoDeAtividadeEClientesAbertos()
    {
        var db = await Carrega();

        var historico = await AtividadeService.GetHistoricoElementoAsync(db.PeriodoPermitido, db.PeriodoPermitido, new Cliente(db), Configuracoes, false);

        Assert.Equal([(new DateOnly(2024, 1, 15), eTipoAtividade.Novo), (new DateOnly(2024, 5, 15), eTipoAtividade.QuaseInativo), (new DateOnly(2024, 8, 15), eTipoAtividade.Inativo)],
                     historico.Where(x => x.EntidadeID == 2).Select(x => (x.Data, x.TipoAtividade)));
        // Only customer 5's Inativo and Recuperado entries are compared; any other entries it has
        // are left out.
        Assert.Equal([(new DateOnly(2024, 7, 5), eTipoAtividade.Inativo), (new DateOnly(2024, 11, 1), eTipoAtividade.Recuperado)],
                     historico.Where(x => x.EntidadeID == 5 && x.TipoAtividade is eTipoAtividade.Inativo or eTipoAtividade.Recuperado).Select(x => (x.Data, x.TipoAtividade)));
        // Gama's first purchase falls in December, so it is the only customer opened between 1 and
        // 20 December.
        Assert.Equal(["Gama"], AtividadeService.ClientesAbertos(db, new(new DateOnly(2024, 12, 1), Fim), new AtividadeService.ClientesAbertosOptions()).Select(c => c.Nome));
    }
}
