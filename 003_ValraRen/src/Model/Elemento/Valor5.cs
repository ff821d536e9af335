/*
 * Exposes the per-item sale value Valor5 as a numeric, money-styled element. It reads display
 * names from the virtual database, takes icon and colour from application resources, and formats
 * totals as currency. Every total is a sum of Valor5 over VendaProduto rows: over everything, over
 * a date range, grouped per entity through an IElementoFiltro, or grouped per period through a
 * caller-supplied mapping. Overloads without todasAsVendas forward false. The date-based overloads
 * join items to their Venda by VendaID so the sale's Emissao date can be tested or grouped.
 */
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class Valor5 : IElemento, IElementoNumerico
    {
        public eTipoSelecao TipoElemento => eTipoSelecao.ValorAdicional5;

        public eTipo? TipoBanco => eTipo.Valor5;

        /// <summary>
        /// Both names come from the database's description for TipoBanco and fall back to an empty
        /// string when there is no type; Descricao, Sigla and the help texts all build on
        /// NomePlural.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// FindResource searches the application resources and throws when the key is missing, and
        /// the cast requires the resource to be of the stated type.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValorAdicional5");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeValorAdicional5");

        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => false;

        /// <summary>
        /// The "C" format uses the current culture, so the same 1234.5 renders with that culture's
        /// currency symbol, separators and decimal places.
        /// </summary>
        public System.Func<double, string> FormatoTotal => (double valor) => { return valor.ToString("C"); };
        public System.Func<double, string> FormatoMedia => (double valor) => { return valor.ToString("C"); };

        public System.Type Type { get => typeof(decimal); }

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;

        public bool RankingInvertido => false;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Valor;

        public bool PossuiAcesso => _virtualDatabase.PossuiValor5;
        public string Descricao => "Total em " + NomePlural;
        public string Sigla => NomePlural;

        private readonly ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;

        public Valor5(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public double GetTotal()
        {
            // Sums over the whole VendasProduto set with no date or sale filter, and returns 0
            // when the set is empty.
            return System.Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Valor5));
        }
        public double GetTotal(System.DateOnly dataInicial, System.DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }
        public double GetTotal(System.DateOnly dataInicial, System.DateOnly dataFinal, bool todasAsVendas)
        {
            // false selects the VendasProdutoForaPeriodo/VendasForaPeriodo pair and true the
            // TodasVendasProduto/TodasVendas pair; items and sales always come from matching sets.
            IEnumerable<VendaProduto> vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            // The inner join drops items whose VendaID has no matching sale. Both date bounds are
            // inclusive, so passing the same date twice totals a single day's Emissao.
            return (double)vendasProdutos.Join(vendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new { vendaProduto, venda })
                                         .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                         .Select(a => a.vendaProduto.Valor5)
                                         .Sum();
        }
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Only the item list is summed; each item's Valor5 counts once regardless of the sales
            // list.
            return (double)vendasProdutos.Sum(x => x.Valor5);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // The filter element decides how items are grouped per entity; each group's Valor5 sum
            // is boxed as object. An entity appears only if the filter returned it.
            return elemento.GetVendasProdutosPorEntidade(todasAsVendas).Select(x => new { x.Key, Valor = x.Value.Sum(vendaProduto => vendaProduto.Valor5) })
                                                                       .ToDictionary(x => x.Key, x => (object)x.Valor);
        }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, System.DateOnly dataInicial, System.DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, System.DateOnly dataInicial, System.DateOnly dataFinal, bool todasAsVendas)
        {
            // Date range and source choice are passed to the filter element, which does the date
            // selection; this method only sums each group.
            return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x => new { x.Key, Valor = x.Value.Sum(vendaProduto => vendaProduto.Valor5) })
                                                                                               .ToDictionary(x => x.Key, x => (object)x.Valor);
        }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // The caller's sales and items are handed to the filter element for grouping, then
            // summed per entity.
            return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos).Select(x => new { x.Key, Valor = x.Value.Sum(vendaProduto => vendaProduto.Valor5) })
                                                                                .ToDictionary(x => x.Key, x => (object)x.Valor);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<System.DateOnly, Periodo> getPeriodo)
        {
            // getPeriodo maps each sale's Emissao to a Periodo, and all items of sales in the same
            // period are summed together. GroupBy yields unique keys, so ToDictionary cannot meet
            // a duplicate, and periods with no sales get no entry.
            return _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                                          .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                                          .Select(g => new { Periodo = g.Key, Valor = g.Sum(x => x.Valor5) })
                                          .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }
        public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<System.DateOnly, Periodo> getPeriodo, System.DateOnly dataInicial, System.DateOnly dataFinal)
        {
            // Unlike GetTotal, this range overload has no todasAsVendas choice and always reads
            // the ForaPeriodo sets, filtering Emissao inclusively on both ends before grouping.
            return _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                                                     .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                                     .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                                                     .Select(g => new { Periodo = g.Key, Valor = g.Sum(x => x.Valor5) })
                                                     .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }
        public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<System.DateOnly, Periodo> getPeriodo, List<ValraRen.VirtualDatabase.DataModel.Venda> vendas, List<ValraRen.VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // Same grouping as the parameterless version, but over the caller's lists, so items
            // whose sale is missing from vendas are left out.
            return vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                          .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                          .Select(g => new { Periodo = g.Key, Valor = g.Sum(x => x.Valor5) })
                          .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }

        /// <summary>
        /// The help sentences reuse the currency formatters and the lower-cased plural name.
        /// </summary>
        public string GetAjudaTotal(double total) { return $"Houve {FormatoTotal(total)} em {NomePlural.ToLower()} no período."; }
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) { return $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por {nomePeriodo}, em média."; }
        public string GetAjudaMediaPorCliente(double total) { return $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por cliente, em média."; }
    }
}
