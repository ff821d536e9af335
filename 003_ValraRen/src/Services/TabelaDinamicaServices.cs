/*
 * Builds a pivot table of sales figures. Sale products are matched by ID between a row dimension
 * and a column dimension, grouped per row/column entity pair and valued by a third element. The
 * result is then handed, with progress and cancellation, to the pivot extension.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Services
{
    public static class TabelaDinamicaServices
    {
        public static (System.Data.DataTable TabelaDinamica, Dictionary<int, string> NomeColunas) GetTabelaDinamica(eTipoSelecao tipoLinha, eTipoSelecao tipoColuna, eTipoSelecao tipoValor, Database database, IProgress<double> progresso, CancellationToken cancellationToken)
        {
            var elementoLinha = ElementoFactory.GetElementoFiltro(tipoLinha, database);
            var elementoColuna = ElementoFactory.GetElementoFiltro(tipoColuna, database);
            // Row and column use the filter factory method, while the value uses GetElemento;
            // listaVazia is one empty sale list shared by every group's total.
            var elementoValor = ElementoFactory.GetElemento(tipoValor, database);
            var listaVazia = new List<Venda>();
            return elementoLinha
                .GetQueryVendasProdutos()
                .Join(
                    elementoColuna.GetQueryVendasProdutos(),
                    linhaVendaProduto => linhaVendaProduto.vendaProduto.ID,
                    colunaVendaProduto => colunaVendaProduto.vendaProduto.ID,
                    (linhaVendaProduto, colunaVendaProduto) => new
                    {
                        linhaVendaProduto,
                        colunaVendaProduto
                    }
                ).GroupBy(
                    g => new { Linha = g.linhaVendaProduto.entidade, Coluna = g.colunaVendaProduto.entidade },
                    a => a.linhaVendaProduto.vendaProduto
                )
                .Select(g => new { g.Key.Linha, g.Key.Coluna, Valor = elementoValor.GetTotal(listaVazia, g.ToList()) })
                .ToList()
                .ToEntidadePivotTable(
                    x => x.Coluna,
                    x => x.Linha,
                    x => x.Sum(y => y.Valor),
                    progresso,
                    cancellationToken
                );
        }
    }
}
