/*
 * Adds up the Valor4 amount on sale items so it can be shown as a money figure. Totals can cover
 * all items, a date range, or caller-supplied lists, and can also be broken down per entity or per
 * period. Every query reads the injected virtual database at call time, so results follow whatever
 * sale collections it exposes then. Labels come from the database's type descriptions, and the
 * icon and colour come from the WPF application resources.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;
using VirtualDB = ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{  
    /// <summary>
    /// Money element whose values are always sums of VendaProduto.Valor4, formatted with the
    /// current culture's currency format.
    /// </summary>
    public class Valor4: IElemento, IElementoNumerico
    {
        private readonly VirtualDB.Database _virtualDatabase;

        public eTipoSelecao TipoElemento => eTipoSelecao.ValorAdicional4;
        public eTipo? TipoBanco => eTipo.Valor4;

        /// <summary>
        /// TipoBanco is fixed to eTipo.Valor4, so the name always comes from the database
        /// description and the empty-string branch is not taken.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular((eTipo)TipoBanco) : "";
        public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural((eTipo)TipoBanco) : "";
  
        /// <summary>
        /// FindResource throws if the key is not in the application resources, so these properties
        /// need the resource dictionaries loaded first.
        /// </summary>
        public ImageSource Icone => 
            (ImageSource)Application.Current.FindResource("IconeValorAdicional4");
        public SolidColorBrush Cor => 
            (SolidColorBrush)Application.Current.FindResource("CorIconeValorAdicional4");

        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => false;
        /// <summary>
        /// The "C" format uses the current culture, so 1234.5 would show as a currency string such
        /// as "R$ 1.234,50" under pt-BR.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => string.Format("{0:C}", valor);
        public Func<double, string> FormatoMedia => valor => string.Format("{0:C}", valor);

        public Type Type => typeof(decimal);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;
        public bool RankingInvertido => false;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Valor;

        /// <summary>
        /// Access is not decided here; it comes straight from the database flag.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.PossuiValor4;
        public string Descricao => $"Total em {NomePlural}";
        public string Sigla => $"{NomePlural}";

        /// <summary>
        /// Only this reference is kept, and no data is copied, so each total reflects the
        /// database's collections when it is called.
        /// </summary>
        public Valor4(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public double GetTotal()
        {
            // No date filter or join is applied: every item in VendasProduto counts, even one
            // whose sale is absent from Vendas.
            return Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Valor4));
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// When todasAsVendas is false, the ForaPeriodo collections are used and the range below is
        /// applied to them. When it is true, the full collections are used instead.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<VendaProduto> vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // This is an inner join, so items whose VendaID matches no sale are dropped. Both
            // bounds are inclusive, so a sale issued on dataFinal is counted.
            return (double)vendasProdutos
                .Join(
                    vendas,
                    vendaProduto => vendaProduto.VendaID,
                    venda => venda.ID,
                    (vendaProduto, venda) => new { vendaProduto, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Sum(a => a.vendaProduto.Valor4);
        }

        /// <summary>
        /// Only the item list is summed. Every item passed in counts, whether or not its sale is in
        /// vendas.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return (double)vendasProdutos.Sum(x => x.Valor4);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// The filter element does the grouping of items by entity, and this method only sums
        /// Valor4 within each group. The totals are boxed as object to match the shared dictionary
        /// type.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento.GetVendasProdutosPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor4)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ValorTotal);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same as the overload without dates, but the element is asked to restrict items to the
        /// inclusive range first.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor4)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ValorTotal);
        }

        /// <summary>
        /// Grouping is done over the caller's sales and items rather than the database's
        /// collections.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento,
                                                                IEnumerable<VirtualDB.Venda> vendas, IEnumerable<VirtualDB.VendaProduto> vendasProdutos)
        {
            return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    Elemento = x.Key,
                    ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor4)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ValorTotal);
        }

        /// <summary>
        /// Each item is bucketed by the period that getPeriodo returns for its sale's issue date,
        /// so Periodo equality decides which items share a total. Periods with no matching items do
        /// not appear in the result. Unlike the dated overload, this one reads Vendas and
        /// VendasProduto.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas
                .Join(
                    _virtualDatabase.VendasProduto,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto }
                )
                .GroupBy(
                    a => getPeriodo(a.venda.Emissao),
                    a => a.vendaProduto,
                    (key, g) => new
                    {
                        Periodo = key,
                        Valor4 = g.Sum(x => x.Valor4)
                    }
                )
                .ToDictionary(x => x.Periodo, x => (object)x.Valor4);
        }

        /// <summary>
        /// This reads the ForaPeriodo collections and keeps only sales issued within the inclusive
        /// range before grouping. For example, a range covering one month with a monthly getPeriodo
        /// gives at most one entry.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return _virtualDatabase.VendasForaPeriodo
                .Join(
                    _virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(
                    a => getPeriodo(a.venda.Emissao),
                    a => a.vendaProduto,
                    (key, g) => new
                    {
                        Periodo = key,
                        Valor = g.Sum(x => x.Valor4)
                    }
                )
                .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }

        /// <summary>
        /// The caller's lists replace the database collections. Items without a matching sale are
        /// dropped by the join.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas
                .Join(
                    vendasProdutos,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto }
                )
                .GroupBy(
                    a => getPeriodo(a.venda.Emissao),
                    a => a.vendaProduto,
                    (key, g) => new
                    {
                        Periodo = key,
                        Valor = g.Sum(x => x.Valor4)
                    }
                )
                .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }

        /// <summary>
        /// The help text is in Portuguese, with the plural name lower-cased to fit mid-sentence.
        /// </summary>
        public string GetAjudaTotal(double total) => $"Houve {FormatoTotal(total)} em {NomePlural.ToLower()} no período.";
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) =>
            $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por {nomePeriodo}, em média.";

        /// <summary>
        /// The caller supplies the per-client average; this method only formats it.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total) => 
            $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por cliente, em média.";
    }
}
