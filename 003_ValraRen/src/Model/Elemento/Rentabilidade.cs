/*
 * Computes sales "Rentabilidade" figures for a report element by summing the Rentabilidade field
 * of sale-line records, and supplies the element's display metadata and help text. Totals come in
 * three scopes: the database's current lines, a date range (lines are joined to their sales and
 * the sale's Emissao date is checked), or lists the caller supplies. Per-entity totals let an
 * IElementoFiltro do the grouping and only sum each group. Per-period totals group the joined
 * lines by a caller-supplied function that maps an emission date to a Periodo. The boolean
 * overloads choose between the database's TodasVendas collections and its ForaPeriodo collections.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Model.Elemento
{
    public class Rentabilidade : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Source of every collection summed here and of the access flag; it is set once in the
        /// constructor and never replaced.
        /// </summary>
        private readonly Database _virtualDatabase;

        public eTipoSelecao TipoElemento => eTipoSelecao.Rentabilidade;
        public eTipo? TipoBanco => null;
        public string NomeSingular => "Rentabilidade";
        public string NomePlural => "Rentabilidade";
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeRentabilidade");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeRentabilidade");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => false;
        /// <summary>
        /// Both formats use the standard "C" specifier, so the text takes the current culture's
        /// currency symbol and decimal places.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => string.Format("{0:C}", valor);
        public Func<double, string> FormatoMedia => valor => string.Format("{0:C}", valor);
        /// <summary>
        /// Totals are returned as double, but the per-entity and per-period dictionaries box the
        /// raw sums without converting them to double.
        /// </summary>
        public Type Type => typeof(decimal);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Valor;
        /// <summary>
        /// Read from the database on every get, so access follows the database's current flag.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.PossuiRentabilidade;
        public bool RankingInvertido => false;
        public string Descricao => "Rentabilidade total das vendas";
        public string Sigla => NomePlural;

        public Rentabilidade(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        #region Totais

        /// <summary>
        /// Sums every line in VendasProduto with no date check and no join, so a line whose sale is
        /// absent is still counted.
        /// </summary>
        public double GetTotal()
        {
            return Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Rentabilidade));
        }

        /// <summary>
        /// Uses the ForaPeriodo collections by default.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Lines and sales are both picked by the same flag, so the join always pairs
            // collections from one source.
            var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // The join is an inner join on VendaID, so a line with no matching sale is dropped.
            // The range includes both ends: with 1 March and 31 March, sales emitted on either day
            // count. An empty result sums to 0.
            return (double)vendasProduto
                            .Join(vendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new { vendaProduto, venda })
                            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                            .Select(a => a.vendaProduto.Rentabilidade)
                            .Sum();
        }

        /// <summary>
        /// The vendas list is never read. Callers must pass lines already restricted to the sales
        /// they want.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return (double)vendasProdutos.Sum(x => x.Rentabilidade);
        }
        #endregion

        #region Totais por entidade

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// The filter element groups the lines by entity. This method only sums each group, and
        /// each entity keeps its sum boxed as object.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            var result = elemento.GetVendasProdutosPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    RentabilidadeTotal = x.Value.Sum(vendaProduto => vendaProduto.Rentabilidade)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.RentabilidadeTotal);

            return result;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The dates and the flag go to the filter unchanged, so the filter decides how the
            // date range is applied.
            var result = elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    RentabilidadeTotal = x.Value.Sum(vendaProduto => vendaProduto.Rentabilidade)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.RentabilidadeTotal);

            return result;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // The caller's sales and lines go straight to the filter.
            var result = elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    Elemento = x.Key,
                    RentabilidadeTotal = x.Value.Sum(vendaProduto => vendaProduto.Rentabilidade)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.RentabilidadeTotal);

            return result;
        }
        #endregion

        #region Totais por período

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // Reads Vendas and VendasProduto, not the collections the flag selects elsewhere.
            // Lines share a key when getPeriodo returns equal Periodo values for their sales'
            // dates. For example, if getPeriodo maps a date to its month, lines of 10.00 and 5.00
            // from sales on 3 and 20 May give one key with 15.00. Periods with no sales get no
            // entry.
            var result = _virtualDatabase.Vendas
                                    .Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                                    .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                                    .Select(g => new
                                    {
                                        Periodo = g.Key,
                                        RentabilidadeTotal = g.Sum(x => x.Rentabilidade)
                                    })
                                    .ToDictionary(x => x.Periodo, x => (object)x.RentabilidadeTotal);

            return result;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Filtering comes before grouping, so a period cut by either range edge sums only its
            // in-range days.
            var result = _virtualDatabase.VendasForaPeriodo
                .Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new
                {
                    Periodo = g.Key,
                    RentabilidadeTotal = g.Sum(x => x.Rentabilidade)
                })
                .ToDictionary(x => x.Periodo, x => (object)x.RentabilidadeTotal);

            return result;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Unlike GetTotal(List, List), this overload joins both lists, so a line counts only
            // if its sale is in vendas.
            var result = vendas
                            .Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                            .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                            .Select(g => new
                            {
                                Periodo = g.Key,
                                RentabilidadeTotal = g.Sum(x => x.Rentabilidade)
                            })
                            .ToDictionary(x => x.Periodo, x => (object)x.RentabilidadeTotal);

            return result;
        }

        #endregion

        public string GetAjudaTotal(double total)
        {
            return $"A rentabilidade total no período foi de {FormatoTotal(total)}.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // The value is formatted as given; any averaging is done by the caller. nomePeriodo is
            // inserted verbatim.
            return $"A rentabilidade média por {nomePeriodo} é de {FormatoMedia(total)}.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            // No division happens here; total must already be the per-client average.
            return $"Cada cliente gera, em média, uma rentabilidade de {FormatoMedia(total)}.";
        }
    }
}
