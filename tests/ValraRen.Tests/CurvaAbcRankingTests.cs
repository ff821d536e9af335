using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Tests;

/// <summary>
/// Curva ABC and ranking, which go through SelecaoHelpers / ElementoFactory (see the test
/// project for when this file joins).
/// </summary>
public class CurvaAbcRankingTests
{
    private static Task<Database> Carrega() => Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);

    [Fact]
    public async Task CurvaAbcClassificaPelaPosicaoNoFaturamento()
    {
        var db = await Carrega();

        var classes = (await CurvaABCService.GetClienteClassificacao(db, 20, 30, 50, eTipoClassificacaoABC.Faturamento))
            .ToDictionary(x => x.ClienteID);

        // Six customers: one slot in A, two in B; Delta never bought and is not classified.
        Assert.Equal(eClassificacaoABC.ClasseA, classes[1].Classificacao);
        Assert.Equal([eClassificacaoABC.ClasseB, eClassificacaoABC.ClasseB], new[] { classes[2].Classificacao, classes[5].Classificacao });
        Assert.Equal([eClassificacaoABC.ClasseC, eClassificacaoABC.ClasseC], new[] { classes[6].Classificacao, classes[3].Classificacao });
        Assert.False(classes.ContainsKey(4));
        Assert.Equal([1, 2, 3, 4, 5], classes.Values.OrderBy(x => x.Posicao).Select(x => x.Posicao));
    }

    [Fact]
    public async Task RankingDeClientesPorValor()
    {
        var db = await Carrega();

        var ranking = RankingServices.GetRanking(eTipoSelecao.Cliente, eTipoSelecao.Valor, db);

        Assert.Equal(["Alfa", "Beta", "Epsilon", "Zeta", "Gama"], ranking.Select(x => x.entityElement.Nome));
        Assert.Equal(900d, Convert.ToDouble(ranking[0].entityValue));
    }
}
