/*
 * Exposes lifetime value, the amount bought per customer, as a numeric element for the selection
 * popup, backed by the in-memory Database given at construction. Totals for the whole data set, a
 * date range or caller-supplied lists are delegated to CalculadoraKPI. Breakdowns by entity join
 * the filter element's item rows to their sales and run the calculator once per entity. Breakdowns
 * by period join sales to their items, group them by the period the caller's function assigns to
 * each emission date, and pass the calculator a summed item value and a distinct customer count.
 * Each result is boxed as object in a dictionary keyed by entity or period.
 */
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Services;
using Cyreren.Services.Model;
using Cyreren.Helpers;
using ValraRen.Views.Controls.PopupSelecao;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// The fixed properties describe the element to the UI; only PossuiAcesso and the calculation
    /// methods read the database.
    /// </summary>
    public class LTV : IElemento, IElementoNumerico
    {
        #region PROPRIEDADES
        private readonly Database _virtualDatabase;

        public eTipoSelecao TipoElemento => eTipoSelecao.LTV;

        public eTipo? TipoBanco => null;

        public string NomeSingular => "LTV: Valor total por cliente";

        public string NomePlural => "LTV: Valor total por cliente";

        public string Sigla => "LTV";

        /// <summary>
        /// FindResource runs on every read and throws if the application resources have no
        /// "IconeLTV" entry; Cor behaves the same way.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeLTV");

        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeLTV");

        public bool PermiteHistorico => false;

        public bool PermiteFiltroDados => false;

        /// <summary>
        /// The "C" format uses the current culture's currency symbol and decimals, so 1234.5
        /// appears as R$ 1.234,50 under pt-BR.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => { return string.Format("{0:C}", valor); };
        public Func<double, string> FormatoMedia => (valor) => { return string.Format("{0:C}", valor); };

        public Type Type => typeof(decimal);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;

        public bool RankingInvertido => false;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIClientes;

        /// <summary>
        /// Access depends only on whether the database reports having a value.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.PossuiValor;

        public string? Descricao => "Lifetime Value é o valor total comprado por cada cliente";
        #endregion
        #region CONSTRUTORES
        public LTV(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }
        #endregion
        #region METODOS PUBLICOS
        public double GetTotal()
        {
            return (double)CalculadoraKPI.LTVValorTotalPorCliente(_virtualDatabase);
        }
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            // This overload passes false for todasAsVendas, as the shorter GetTotalPorEntidade
            // overloads also do.
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return (double)CalculadoraKPI.LTVValorTotalPorCliente(_virtualDatabase, dataInicial, dataFinal, todasAsVendas);
        }

        /// <summary>
        /// Passes the item list before the sale list, the reverse of this method's parameter order.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return (double)CalculadoraKPI.LTVValorTotalPorCliente(vendasProdutos, vendas);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            var itensVenda = elemento.GetQueryVendasProdutos(todasAsVendas);
            // The item query and the sale source use the same flag, because items whose sale is
            // missing from the chosen collection are dropped by the inner join.
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            // Each item row is paired with its sale and grouped by entity, so a sale with three
            // matching items appears three times in that group's sale sequence. Entities with no
            // joined rows are absent from the result. GroupBy keys are unique, so ToDictionary
            // cannot receive a duplicate key.
            return itensVenda
            .Join(vendas, itemElemento => itemElemento.vendaProduto.VendaID, venda => venda.ID, (itemElemento, venda) => new { itemElemento, venda })
            .GroupBy(a => a.itemElemento.entidade, a => new { venda = a.venda, vendaProduto = a.itemElemento.vendaProduto })
            .Select(g => new { Entidade = g.Key, LTV = CalculadoraKPI.LTVValorTotalPorCliente(g.Select(x => x.vendaProduto), g.Select(x => x.venda))})
            .ToDictionary(x => x.Entidade, x => (object)x.LTV);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var itensVenda = elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas);
            // Without todasAsVendas, sales come from VendasForaPeriodo rather than Vendas, while
            // the item query receives the date range itself.
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            return itensVenda
            .Join(vendas, itemElemento => itemElemento.vendaProduto.VendaID, venda => venda.ID, (itemElemento, venda) => new { itemElemento, venda })
            .GroupBy(a => a.itemElemento.entidade, a => new { venda = a.venda, vendaProduto = a.itemElemento.vendaProduto })
            .Select(g => new { Entidade = g.Key, LTV = CalculadoraKPI.LTVValorTotalPorCliente(g.Select(x => x.vendaProduto), g.Select(x => x.venda)) })
            .ToDictionary(x => x.Entidade, x => (object)x.LTV);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // The caller's sale list both builds the item query and forms the join side, so no
            // database collection is read here.
            var itensVenda = elemento.GetQueryVendasProdutos(vendas, vendasProdutos);

            return itensVenda
            .Join(vendas, itemElemento => itemElemento.vendaProduto.VendaID, venda => venda.ID, (itemElemento, venda) => new { itemElemento, venda })
            .GroupBy(a => a.itemElemento.entidade, a => new { venda = a.venda, vendaProduto = a.itemElemento.vendaProduto })
            .Select(g => new { Entidade = g.Key, LTV = CalculadoraKPI.LTVValorTotalPorCliente(g.Select(x => x.vendaProduto), g.Select(x => x.venda)) })
            .ToDictionary(x => x.Entidade, x => (object)x.LTV);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // Within each period, item values are summed and each customer is counted once. For
            // example, items of 100 and 50 from customer 1 and 30 from customer 2 in the same
            // period give the calculator 180 and 2. The period comes from the sale's emission
            // date.
            return _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                                                 .GroupBy(a => getPeriodo(a.venda.Emissao), a => new { vendaProduto = a.vendaProduto, ClienteID = a.venda.ClienteID })
                                                 .Select(g => new { Periodo = g.Key, LTV = CalculadoraKPI.LTVValorTotalPorCliente(g.Sum(x => x.vendaProduto.Valor), g.Select(x => x.ClienteID).Distinct().Count()) })
                                                 .ToDictionary(x => x.Periodo, x => (object)x.LTV);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // The date filter is applied after the join, to the sale's emission date, and both
            // bounds are inclusive.
            return _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                                                      .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                                      .GroupBy(a => getPeriodo(a.venda.Emissao), a => new { vendaProduto = a.vendaProduto, ClienteID = a.venda.ClienteID })
                                                      .Select(g => new { Periodo = g.Key, LTV = CalculadoraKPI.LTVValorTotalPorCliente(g.Sum(x => x.vendaProduto.Valor), g.Select(x => x.ClienteID).Distinct().Count()) })
                                                      .ToDictionary(x => x.Periodo, x => (object)x.LTV);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Uses the same grouping as the database overload but over the caller's lists, so
            // items whose VendaID matches no listed sale are dropped.
            return vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => new { vendaProduto = a.vendaProduto, ClienteID = a.venda.ClienteID })
                .Select(g => new { Periodo = g.Key, LTV = CalculadoraKPI.LTVValorTotalPorCliente(g.Sum(x => x.vendaProduto.Valor), g.Select(x => x.ClienteID).Distinct().Count()) })
                .ToDictionary(x => x.Periodo, x => (object)x.LTV);
        }

        public string GetAjudaTotal(double total)
        {
            // The help text treats the total as a per-customer average and formats it with the
            // currency format from FormatoTotal.
            return "Cada cliente comprou, em média, " + FormatoTotal(total) + " no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
           return "";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }

        #endregion
    }
}
