using ValraRen.Helpers.Extensions;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Tests;

/// <summary>
/// The rows of the sales report by city (RelatorioVendas, Cidade), as the report view builds and
/// searches them.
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
    public async Task BuscaFiltraAsLinhasPelosCamposPesquisaveis()
    {
        var db = await Carrega();
        var linhas = RelatorioVendasCidadeList.Lista(db, new Progress<double>()).ToList();

        Assert.Single(linhas.Busca("campinas"));
        Assert.Empty(linhas.Busca("sorocaba"));
        Assert.Single(linhas.Busca(" "));
    }
}
