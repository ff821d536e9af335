using Autofac;
using Cyreren.Helpers.Datas;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Services.MetaServices;
using ValraRen.Views.Modulos.Acompanhamento;
using ValraRen.Views.Modulos.Acompanhamento.Metas;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;
using ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Tests;

/// <summary>The sales summaries (day, week, month) of 003 on the file BancoVendas makes.</summary>
public class AcompanhamentoTests
{
    [Fact]
    public async Task MaioresPedidosDoPeriodoPorValorComPosicao()
    {
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        var novembro = new Periodo(new(2024, 11, 1), new(2024, 11, 30));
        var vendas = db.VendasForaPeriodo.Where(venda => novembro.PossuiData(venda.Emissao)).ToList();
        var vendasProdutos = db.VendasProdutoForaPeriodo
            .Join(vendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => vendaProduto)
            .ToList();

        var maiores = PedidoItemRanking.GetMaioresPedidos(db, vendas, vendasProdutos, 2);

        Assert.Equal([("Alfa", 200m, 1), ("Epsilon", 120m, 2)], maiores.Select(pedido => (pedido.Cliente, pedido.Valor, pedido.Posicao)));
        Assert.Equal("Campinas - Estado 1", maiores[0].Cidade);
    }

    [Fact]
    public async Task NovidadesDaSemanaEDoMes()
    {
        // The news read the user's preferences through the container, as the program does.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), $"valra-{Guid.NewGuid():N}"));
        var preferencias = Preferencias.LoadPreferencias();
        preferencias.Atividade_MesesInativo = 6;
        preferencias.Atividade_MesesQuaseInativo = 3;
        AppContainer.Build(builder => builder.RegisterInstance<IPreferencias>(preferencias));
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);

        NovidadesPeriodo Novidades(DateOnly inicio, DateOnly fim)
        {
            var periodo = new Periodo(inicio, fim);
            return NovidadesPeriodo.Calcula(db, periodo, db.VendasForaPeriodo.Where(venda => periodo.PossuiData(venda.Emissao)).ToList());
        }

        var dezembro = Novidades(new(2024, 12, 1), new(2024, 12, 31));
        Assert.Equal(["Gama"], dezembro.ClientesNovos.Select(cliente => cliente.Nome));
        Assert.Empty(dezembro.ClientesRecuperados);
        // The only city and rep also sold before December.
        Assert.Empty(dezembro.CidadesNovas);
        Assert.Empty(dezembro.RepresentantesNovos);

        var novembro = Novidades(new(2024, 11, 1), new(2024, 11, 30));
        Assert.Equal(["Epsilon"], novembro.ClientesRecuperados.Select(cliente => cliente.Nome));

        // Beta's last sale (15 February) is six months before a day of August.
        var agosto = Novidades(new(2024, 8, 1), new(2024, 8, 31));
        Assert.Equal(["Beta"], agosto.ClientesInativos.Select(cliente => cliente.Nome));

        // The first sales of the file fall in January; later sales do not make them old.
        var janeiro = Novidades(new(2024, 1, 1), new(2024, 1, 31));
        Assert.Equal(["Campinas"], janeiro.CidadesNovas.Select(cidade => cidade.Nome));
        Assert.Single(janeiro.EstadosNovos);
        Assert.Single(janeiro.RepresentantesNovos);
    }

    [Fact]
    public void AnoAnteriorComparaOsMesmosDiasDaSemanaTruncada()
    {
        // The last week of the file ends on its last sale, a Friday: the same five dates a year
        // earlier, not seven days.
        var semana = new Periodo(new(2024, 12, 16), new(2024, 12, 20));
        var permitido = new Periodo(new(2023, 1, 2), new(2024, 12, 20));

        var anterior = new TipoComparacaoAnoAnterior().GetSemanaAnterior(semana, permitido);

        Assert.Equal((new DateOnly(2023, 12, 16), new DateOnly(2023, 12, 20)), (anterior.Inicial, anterior.Final));
    }

    [Fact]
    public async Task MetaPorFiltroNaoContaVendasDepoisDaData()
    {
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        var meta = new MetaResponse
        {
            ID = 1, Nome = "Novembro", Valor = 1, DataInicio = new(2024, 11, 1), DataFim = new(2024, 11, 30),
            MetaTipoID = eTipoMeta.Valor, Segmentacao = eSegmentacaoMeta.PorFiltro,
            Filtros = new MetaResponseFiltro { TipoFiltro = Cyreren.Services.Model.eTipo.Cliente, Filtros = [new() { ID = 1, Filtro = "Alfa", Valor = 150m }] },
        };

        // On 31 October nothing of November has been sold yet.
        var andamento = (MetaAndamentoValorFiltro)new MetaAndamentoValorFiltroFactory().GetFromMetaResponse(meta, db, new(2024, 10, 31));

        Assert.Equal(0m, andamento.Filtros.Single().Realizado);
    }
}
