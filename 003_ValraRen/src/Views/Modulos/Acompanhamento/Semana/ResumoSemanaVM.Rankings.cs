/*
 * Builds four top-five rankings for a weekly summary: products and clients by sold value, and
 * representatives by sold value and by distinct clients served. Each method joins the week's sales
 * or sale lines to the virtual database's entity lists, groups and totals them, and keeps the five
 * largest. It then refills a series collection and sets the matching axis labels. Inner joins drop
 * rows whose product, client or representative is not found. Empty input leaves a series and its
 * labels empty.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.VirtualDatabase.DataModel;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    public partial class ResumoSemanaVM : INotifyPropertyChanged
    {
        private void AtualizarRankingProdutos(List<VendaProduto> vendasProdutosSemana)
        {
            // Products are grouped by name, so two products with the same name are merged into one
            // bar. Sorting descending before Take(5) picks the five largest totals. Sorting
            // ascending afterwards lists them smallest first, e.g. totals 900, 500, 700, 100, 300,
            // 50 become 100, 300, 500, 700, 900.
            var rankingProdutos = vendasProdutosSemana
                .Join(_virtualDatabase.ProdutosForaPeriodo, vendaProduto => vendaProduto.ProdutoID, produto => produto.ID, (vendaProduto, produto) => new { vendaProduto, produto })
                .GroupBy(a => a.produto.Nome, a => a.vendaProduto.Valor)
                .Select(g => new { Produto = g.Key, Valor = g.Sum(x => x) })
                .OrderByDescending(x => x.Valor)
                .Take(5)
                .OrderBy(x => x.Valor)
                .ToList();

            // Clearing first keeps the previous week's values from piling up ahead of the new
            // ranking.
            _seriesRankingProdutos.Clear();
            _seriesRankingProdutos.AddRange(rankingProdutos.Select(x => x.Valor).ToArray());

            // Only the product ranking sets an X axis here; its values are formatted as currency
            // in the current culture.
            XRankingProdutos = ChartServices.GetRankingXAxis(value => value.ToString("C"));
            // Labels are built from the same ordered list as the series, so each name lines up
            // with its value.
            YRankingProdutos = ChartServices.GetRankingYAxis(rankingProdutos.Select(x => x.Produto.Truncate(20)).ToArray());
        }

        private void AtualizarRankingClientes(List<Venda> vendasDaSemana, List<VendaProduto> vendasProdutoDaSemana)
        {
            // The sale lines are first matched to their sale, which gives the client ID. Grouping
            // is by client object, so totals are kept per client.
            var rankingClientes = vendasProdutoDaSemana
                .Join(vendasDaSemana, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new { vendaProduto, venda })
                .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .GroupBy(a => a.cliente, a => a.a.vendaProduto.Valor)
                .Select(g => new { Cliente = g.Key, Valor = g.Sum(x => x) })
                .OrderByDescending(x => x.Valor)
                .Take(5)
                .OrderBy(x => x.Valor)
                .ToList();

            _seriesMaioresClientes.Clear();
            _seriesMaioresClientes.AddRange(rankingClientes.Select(x => x.Valor).ToArray());

            YMaioresClientes = ChartServices.GetRankingYAxis(rankingClientes.Select(x => x.Cliente.ToString().Truncate(15)).ToArray());
        }

        private void AtualizarRepresentantesValores(List<VendaProduto> vendasProdutosSemana, List<Venda> vendasSemana)
        {
            // The sale lines are matched to their sale for the representative ID, then summed per
            // representative.
            var representanteValores = vendasProdutosSemana
                .Join(vendasSemana, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new { vendaProduto, venda })
                .Join(_virtualDatabase.RepresentantesForaPeriodo, a => a.venda.RepresentanteID, representantes => representantes.ID, (a, representantes) => new { a, representantes })
                .GroupBy(a => a.representantes, a => a.a.vendaProduto.Valor)
                .Select(g => new { Representante = g.Key, Valor = g.Sum(x => x) })
                .OrderByDescending(x => x.Valor)
                .Take(5)
                .OrderBy(x => x.Valor)
                .ToList();

            _seriesRepresentantesValores.Clear();
            _seriesRepresentantesValores.AddRange(representanteValores.Select(x => x.Valor).ToArray());

            YRepresentantesValores = ChartServices.GetRankingYAxis(representanteValores.Select(x => x.Representante.ToString().Truncate(15)).ToArray());
        }

        private void AtualizarRepresentantesAtendimentos(List<Venda> vendasSemana)
        {
            // Counts distinct client IDs rather than sales, so three sales to one client count as
            // one visit.
            var representanteAtendimentos = vendasSemana
                .Join(_virtualDatabase.RepresentantesForaPeriodo, venda => venda.RepresentanteID, representantes => representantes.ID, (venda, representantes) => new { venda, representantes })
                .GroupBy(a => a.representantes, a => a.venda.ClienteID)
                .Select(g => new { Representante = g.Key, Atendimentos = g.Select(x => x).Distinct().Count() })
                .OrderByDescending(x => x.Atendimentos)
                .Take(5)
                .OrderBy(x => x.Atendimentos)
                .ToList();

            _seriesRepresentantesAtendimentos.Clear();
            _seriesRepresentantesAtendimentos.AddRange(representanteAtendimentos.Select(x => x.Atendimentos).ToArray());

            YRepresentantesAtendimentos = ChartServices.GetRankingYAxis(representanteAtendimentos.Select(x => x.Representante.ToString().Truncate(15)).ToArray());
        }

    }
}
