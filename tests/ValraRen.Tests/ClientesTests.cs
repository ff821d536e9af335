/*
 * Each test builds a fresh BancoVendas file and loads it through Database.GetVirtualDatabase. It
 * then works out per-client classes or activity types with a service, hands them to a report's
 * Lista and checks the grouped rows against totals worked out by hand from BancoVendas.Vendas. No
 * state is shared, since every test makes its own file.
 */
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes;
using ValraRen.Views.Modulos.Clientes.CurvaABC.Visualizacoes;
using ValraRen.VirtualDatabase.DataModel;
using System.Data.SQLite;

namespace ValraRen.Tests;

/// <summary>
/// The Clientes module's reports, over the small sales file of BancoVendas.
/// </summary>
public class ClientesTests
{
    [Fact]
    public async Task CurvaAbcAgrupadaPorClasseSomaClientesValoresEQuantidades()
    {
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        // Classes customers by revenue with shares of 20, 30 and 50; the report below groups
        // whatever rows this returns.
        var classes = await CurvaABCService.GetClienteClassificacao(db, 20, 30, 50, eTipoClassificacaoABC.Faturamento);

        // Keying by class assumes one row per class; a repeated class would throw.
        var linhas = RelatorioCurvaABCClienteStatusList.Lista(db, classes, null!).ToDictionary(x => x.Classificacao);

        // A: Alfa (8 sales of quantity 2); B: Beta and Epsilon; C: Zeta and Gama.
        Assert.Equal((1, 900m, 16d), (linhas[eClassificacaoABC.ClasseA].QuantidadeClientes, linhas[eClassificacaoABC.ClasseA].Valor, linhas[eClassificacaoABC.ClasseA].Quantidade));
        // Beta 400 + Epsilon 270 = 670; four sales of quantity 2 give 8.
        Assert.Equal((2, 670m, 8d), (linhas[eClassificacaoABC.ClasseB].QuantidadeClientes, linhas[eClassificacaoABC.ClasseB].Valor, linhas[eClassificacaoABC.ClasseB].Quantidade));
        // Zeta 240 + Gama 50 = 290, again from four sales.
        Assert.Equal((2, 290m, 8d), (linhas[eClassificacaoABC.ClasseC].QuantidadeClientes, linhas[eClassificacaoABC.ClasseC].Valor, linhas[eClassificacaoABC.ClasseC].Quantidade));
        // A fraction, not a percent: 900 / 1860 ≈ 0.4839, checked to four places.
        Assert.Equal(900f / 1860f, linhas[eClassificacaoABC.ClasseA].PercentualValor, 4);
    }

    [Fact]
    public async Task CurvaAbcPorClienteTicketMedioPorPedidoENaoPorItem()
    {
        var caminho = BancoVendas.Cria();
        // The extra line is written and the connection closed before the file is loaded, so the
        // loaded data includes it.
        using (var conexao = new SQLiteConnection($"Data Source={caminho}"))
        {
            conexao.Open();
            // Alfa's first order gets a second product line of 100.
            using var comando = new SQLiteCommand("INSERT INTO VendaProduto VALUES (100, 1, 1, 2, 0, 0, 0, 100, 25, 0, 0, 0, 0, 0);", conexao);
            comando.ExecuteNonQuery();
        }
        var db = await Database.GetVirtualDatabase(caminho, "", null!, [], null!);
        var classes = await CurvaABCService.GetClienteClassificacao(db, 20, 30, 50, eTipoClassificacaoABC.Faturamento);

        // Averaging per line would give 1000 / 9 ≈ 111.1, so the expected 125 shows that lines are
        // grouped into orders first.
        var alfa = RelatorioCurvaABCClienteList.Lista(db, classes, null!)!.Single(x => x.ClienteID == 1);

        // 1000 over 8 orders of 9 product lines.
        Assert.Equal((8, 125m), (alfa.Pedidos, alfa.TicketMedio));
    }

    [Fact]
    public async Task CarteiraAgrupadaPorAtividadeDaMargemTicketETempoDeVida()
    {
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        // Thresholds are in months; with the evaluation date below, only Alfa, who bought that
        // very day, is expected to be Ativo.
        var configuracoes = new ConfiguracoesAtividade { MesesParaSeTornarInativo = 6, MesesParaSeTornarQuaseInativo = 3, MesesConsideradoNovo = 2 };
        // Dated at the file's last sale.
        var tipos = AtividadeService.GetAtividadeNaData(new ValraRen.Model.Elemento.Cliente(db), new DateOnly(2024, 12, 20), db.PeriodoSelecionado, db.PeriodoPermitido, configuracoes, false).ToList();

        var ativos = RelatorioAtividadeClienteStatusList.Lista(db, [eTipoAtividade.Ativo], tipos, false, null!).Single();

        // Alfa alone: 8 orders worth 900 with a 25% return, bought from 2024-01-10 to 2024-12-20.
        Assert.Equal((1, 900m, 8), (ativos.QuantidadeClientes, ativos.Valor, ativos.Pedidos));
        // Profitability is a quarter of every value, so the margin is 25, expressed in percent.
        Assert.Equal(25f, ativos.Margem, 3);
        // 900 over 8 orders.
        Assert.Equal(112.5m, ativos.TicketMedio);
        // Days from 2024-01-10 to 2024-12-20: day 355 minus day 10 of the leap year gives 345.
        Assert.Equal(345d, ativos.TempoDeVida);
    }

    [Fact]
    public async Task CarteiraDeCidadesPorAtividadeComPercentuais()
    {
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        var configuracoes = new ConfiguracoesAtividade { MesesParaSeTornarInativo = 6, MesesParaSeTornarQuaseInativo = 3, MesesConsideradoNovo = 2 };
        var tipos = AtividadeService.GetAtividadeNaData(new ValraRen.Model.Elemento.Cidade(db), new DateOnly(2024, 12, 20), db.PeriodoSelecionado, db.PeriodoPermitido, configuracoes, false).ToList();

        // Every activity type is passed, so the single city row takes in all clients.
        var linha = RelatorioAtividadeCidadeStatusList.Lista(db, Enum.GetValues<eTipoAtividade>(), tipos, true, null!).Single();

        // Campinas, the only city, holds all five buyers of the six clients and every sale.
        Assert.Equal((100f, 100f, 100f, 100f), (linha.PercentualCidades, linha.PercentualValor, linha.PercentualQuantidade, linha.PedidosPercentual));
        // Five of six clients gives 500 / 6 ≈ 83.33 here, a percent, unlike the fraction in the
        // ABC report.
        Assert.Equal(500f / 6, linha.PercentualClientes, 3);
    }
}
