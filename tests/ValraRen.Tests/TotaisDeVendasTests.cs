using ValraRen.Helpers.Extensions;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;

namespace ValraRen.Tests;

/// <summary>
/// The rows of the sales report (RelatorioVendas) by city, by another dimension and by order item,
/// as the report views build and search them.
/// </summary>
public class TotaisDeVendasTests
{
    private static Task<Database> Carrega() => Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);

    [Fact]
    public async Task VendasPorCidadeSomamAsVendasDosClientesDaCidade()
    {
        var db = await Carrega();

        var cidade = Assert.Single(RelatorioVendasCidadeList.Lista(db, new Progress<double>()).ToList());

        Assert.Equal("Campinas", cidade.Nome);
        Assert.Equal(1860m, cidade.ValorTotal);
        Assert.Equal(32d, cidade.Quantidade);
        Assert.Equal(16, cidade.Pedidos);
        Assert.Equal(5, cidade.Clientes);
        // 351 days from the first sale (2024-01-05) to the last (2024-12-20), over 16 orders.
        Assert.Equal(351d / 16, cidade.DiasEntrePedidos);
    }

    [Fact]
    public async Task MargemDaLinhaEARentabilidadeSobreOValor()
    {
        var db = await Carrega();

        // Every line has a profitability of a quarter of its value, as the totals' margin.
        Assert.Equal(0.25f, RelatorioVendasCidadeList.Lista(db, new Progress<double>()).Single().Margem);
        Assert.Equal(0.25f, RelatorioVendasDetalheList.Lista(db, eTipo.Representante, new Progress<double>()).Single().Margem);
        var item = RelatorioVendasNotaItemList.Lista(db, new Progress<double>()).First(x => x.Nota == "NF1");
        Assert.Equal((0.25f, 50m, new DateOnly(2024, 1, 10)), (item.Margem, item.PrecoMedioProduto, item.Emissao));
    }

    [Fact]
    public async Task BuscaFiltraAsLinhasPelosCamposPesquisaveis()
    {
        var db = await Carrega();
        var linhas = RelatorioVendasCidadeList.Lista(db, new Progress<double>()).ToList();

        Assert.Single(linhas.Busca("campinas"));
        Assert.Empty(linhas.Busca("sorocaba"));
        Assert.Single(linhas.Busca(" "));
    }
}
