using ValraRen.Helpers.Extensions;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using System.Data.SQLite;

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
    public async Task ValorMedioPorDiaDivideOValorPelosDiasEntreOPrimeiroEOUltimoPedido()
    {
        var db = await Carrega();

        // 1860 sold from 2024-01-05 to 2024-12-20, 350 days apart.
        Assert.Equal(1860m / 350, RelatorioVendasDetalheList.Lista(db, eTipo.Representante, new Progress<double>()).Single().ValorMedioPorDia);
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

    /// <summary>
    /// The sales file with every client, product and sale linked to its five field records, which
    /// the reports by client, network, product and order join; extra SQL runs before loading.
    /// </summary>
    private static Task<Database> CarregaComCampos(string sqlExtra = "")
    {
        var caminho = BancoVendas.Cria();
        using (var conexao = new SQLiteConnection($"Data Source={caminho}"))
        {
            conexao.Open();
            var sql = sqlExtra + string.Concat(new[] { "Cliente", "Produto", "Venda" }.Select(t =>
                $"UPDATE {t} SET Campo1ID = 1, Campo2ID = 1, Campo3ID = 1, Campo4ID = 1, Campo5ID = 1;"
                + string.Concat(Enumerable.Range(1, 5).Select(n => $"INSERT INTO {t}Campo{n} VALUES (1, @{t}{n});"))));
            using var comando = new SQLiteCommand(sql, conexao);
            foreach (var t in new[] { "Cliente", "Produto", "Venda" })
                for (int n = 1; n <= 5; n++)
                    comando.Parameters.AddWithValue($"@{t}{n}", $"{t[0]}{n}");
            comando.ExecuteNonQuery();
        }
        return Database.GetVirtualDatabase(caminho, "", null!, [], null!);
    }

    [Fact]
    public async Task FiliaisAgrupadasPelaRaizDoCnpj()
    {
        // Alfa and Beta share a tax-ID root.
        var db = await CarregaComCampos("UPDATE Cliente SET CnpjInicio = '1' WHERE ID IN (1, 2);");

        var rede = RelatorioVendasClienteFiliaisAgrupadasList.Lista(db, new Progress<double>()).Single(x => x.CNPJ == "1");

        // The row stands for the group's first client, whose ID a selection looks up.
        Assert.Equal((1, "Alfa", 2, 1300m, "C1"), (rede.ID, rede.Nome, rede.Filiais, rede.Valor, rede.Campos1));
    }

    [Fact]
    public async Task TicketMedioDaRedeDivideOValorPelosPedidos()
    {
        // Beta's first sale falls on the day of Alfa's first: ten orders of the network on nine dates.
        var db = await CarregaComCampos("UPDATE Cliente SET CnpjInicio = '1' WHERE ID IN (1, 2);"
            + "UPDATE Venda SET Emissao = (SELECT Emissao FROM Venda WHERE ID = 1) WHERE ID = 9;");

        var rede = RelatorioVendasClienteFiliaisAgrupadasList.Lista(db, new Progress<double>()).Single(x => x.CNPJ == "1");

        Assert.Equal((10, 130m), (rede.Pedidos, rede.TicketMedio));
    }

    [Fact]
    public async Task MesSemValorVendidoTemMargemZero()
    {
        // February's two sales (Beta's second, Zeta's first) were given away.
        var db = await CarregaComCampos("UPDATE VendaProduto SET Valor = 0, Rentabilidade = 0 WHERE VendaID IN (10, 14);");

        var fevereiro = RelatorioVendasPeriodoList.Lista(db, Cyreren.Helpers.Datas.Mes.GetMes, new Progress<double>()).Single(x => x.Periodo.Inicial == new DateOnly(2024, 2, 1));

        Assert.Equal((2, 0m, 0f), (fevereiro.Pedidos, fevereiro.ValorTotal, fevereiro.Margem));
    }

    [Fact]
    public async Task SemRentabilidadeAsParticipacoesDaRentabilidadeSaoZero()
    {
        // A sales file that brings no profitability.
        var db = await CarregaComCampos("UPDATE VendaProduto SET Rentabilidade = 0;");

        Assert.Equal(0f, RelatorioVendasCidadeList.Lista(db, new Progress<double>()).Single().RentabilidadePercentual);
        Assert.All(RelatorioVendasPeriodoList.Lista(db, Cyreren.Helpers.Datas.Mes.GetMes, new Progress<double>()), x => Assert.Equal(0f, x.RentabilidadePercentual));
    }

    [Fact]
    public async Task PorProdutoEPorPedidoComParticipacaoEMargem()
    {
        var db = await CarregaComCampos();

        var produto = RelatorioVendasProdutoList.Lista(db, new Progress<double>()).Single();
        // Five clients bought the product over 16 sales; margin in percent, like its shares.
        Assert.Equal((5, 25f, 100f), (produto.Clientes, produto.Margem, produto.ValorPercentual));

        var nota = RelatorioVendasNotaList.Lista(db, new Progress<double>()).Single(x => x.Nota == "NF1");
        // NF1 sold 100 of 1860, two units of 32.
        Assert.Equal((100f / 1860 * 100, 6.25f, 0.25f, 50m), (nota.ValorPercentual, nota.QuantidadePercentual, nota.Margem, nota.PrecoMedioProduto));
    }

    [Fact]
    public async Task PorProdutoUmPedidoComDoisItensContaUmaVez()
    {
        // The last sale (NF8, 100) gets a second item of the product, worth 50.
        var db = await CarregaComCampos("INSERT INTO VendaProduto VALUES (17, 8, 1, 2, 0, 0, 0, 50, 12.5, 0, 0, 0, 0, 0);");

        var produto = RelatorioVendasProdutoList.Lista(db, new Progress<double>()).Single();

        Assert.Equal((16, 150m), (produto.Pedidos, produto.ValorUltimaVenda));
    }
}
