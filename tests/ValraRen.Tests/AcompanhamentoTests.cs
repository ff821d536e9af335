using Cyreren.Helpers.Datas;
using ValraRen.Views.Modulos.Acompanhamento;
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
}
