/*
 * Defines the "average quantity per order" sales KPI as a selectable numeric element. It supplies
 * display metadata and computes values by passing sale items to
 * CalculadoraKPI.QuantidadeMediaPorPedido. Values come in three shapes: one overall number, one
 * per entity grouped by an IElementoFiltro, and one per period. Per-period values come from
 * joining sales to their items on sale ID and grouping by a caller-supplied period function. The
 * only state is the database given to the constructor, which the overall and per-period overloads
 * read. Overloads without a todasVendas flag forward with false.
 */
using ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;

using System.Windows;
using System.Windows.Media;
using ValraRen.Services;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Implements both the general element contract and the numeric one, so it can be totalled,
    /// ranked and shown in history views. PermiteFiltroDados is false, so it cannot act as a data
    /// filter.
    /// </summary>
    public class QuantidadeMediaPedido : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Read-only source for every overload that does not receive its own sale lists. Its Vendas
        /// and VendasForaPeriodo collections feed the per-period queries.
        /// </summary>
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;

        public Views.Controls.PopupSelecao.eTipoSelecao TipoElemento { get { return Views.Controls.PopupSelecao.eTipoSelecao.QuantidadeMediaPorPedido; } }
        public Cyreren.Services.Model.eTipo? TipoBanco { get { return null; } }
        public string NomeSingular { get { return "Quantidade média por pedido"; } }
        public string NomePlural { get { return "Quantidade média por pedido"; } }
        public string Sigla { get { return "Qtde. média por pedido"; } }
        /// <summary>
        /// Looked up through WPF FindResource on each access, which throws if the key is absent
        /// from the application resources.
        /// </summary>
        public ImageSource Icone { get { return (ImageSource)Application.Current.FindResource("IconeQuantidadeMediaPorPedido"); } }
        public SolidColorBrush Cor { get { return (SolidColorBrush)Application.Current.FindResource("CorIconeQuantidadeMediaPorPedido"); } }
        public bool PermiteHistorico { get { return true; } }
        public bool PermiteFiltroDados { get { return false; } }
        /// <summary>
        /// Both total and average use two decimals with the current culture's separators, so 3.456
        /// is shown as "3.46" under an invariant-style culture.
        /// </summary>
        public Func<double, string> FormatoTotal { get { return (valor => string.Format("{0:N2}", valor)); } }
        public Func<double, string> FormatoMedia { get { return (valor => string.Format("{0:N2}", valor)); } }
        public Type Type { get { return typeof(double); } }
        public eEstiloTotalColuna EstiloTotalColuna { get { return eEstiloTotalColuna.Numerico; } }
        public bool RankingInvertido { get { return false; } }
        public eCategoriaElemento CategoriaElemento { get { return eCategoriaElemento.KPIVendas; } }
        public bool PossuiAcesso { get { return true; } }
        public string Descricao { get { return "Quantidade média vendida por pedido"; } }

        public QuantidadeMediaPedido(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Whole-database value, unrestricted by date.
        /// </summary>
        public double GetTotal() { return (double)CalculadoraKPI.QuantidadeMediaPorPedido(_virtualDatabase); }
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) { return GetTotal(dataInicial, dataFinal, false); }
        /// <summary>
        /// The date range and the todasVendas flag are handed straight to the calculator, which
        /// decides how to apply them.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas) { return (double)CalculadoraKPI.QuantidadeMediaPorPedido(_virtualDatabase, dataInicial, dataFinal, todasVendas); }
        public double GetTotal(List<VirtualDatabase.DataModel.Venda> vendas, List<VirtualDatabase.DataModel.VendaProduto> vendasProdutos) { return (double)CalculadoraKPI.QuantidadeMediaPorPedido(vendasProdutos); }

        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) { return GetTotalPorEntidade(elemento, false); }
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // The filter element does the grouping into entities. Each entity's item collection is
            // then reduced to one average, boxed as object to fit the shared dictionary type.
            return elemento.GetVendasProdutosPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    QuantidadeMediaPedido = CalculadoraKPI.QuantidadeMediaPorPedido(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.QuantidadeMediaPedido);
        }
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) { return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false); }
        /// <summary>
        /// Same reduction as the undated overload, but the grouping is restricted by the filter
        /// element to the given dates.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    QuantidadeMediaPedido = CalculadoraKPI.QuantidadeMediaPorPedido(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.QuantidadeMediaPedido);
        }
        /// <summary>
        /// Grouping uses the caller's sales and items instead of the database, allowing an
        /// already-filtered subset to be broken down by entity.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    Elemento = x.Key,
                    QuantidadeMediaPedido = CalculadoraKPI.QuantidadeMediaPorPedido(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.QuantidadeMediaPedido);
        }

        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo)
        {
            // The inner join drops sales with no items and items with no matching sale. The
            // GroupBy keeps only the items, keyed by the period of their sale's Emission date. For
            // example, with monthly periods, a January 5 sale with 2 items and a January 20 sale
            // with 1 item give a January group of 3 items. Periods with no sales get no entry.
            return _virtualDatabase.Vendas
                .Join(_virtualDatabase.VendasProduto,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(x => getPeriodo(x.venda.Emissao), x => x.vendaProduto)
                .Select(g => new
                {
                    Periodo = g.Key,
                    QuantidadeMedia = CalculadoraKPI.QuantidadeMediaPorPedido(g)
                })
                .ToDictionary(x => x.Periodo, x => (object)x.QuantidadeMedia);
        }
        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Reads the ForaPeriodo collections rather than Vendas, then keeps sales whose Emissao
            // falls inside the range. Both ends of the range are inclusive.
            return _virtualDatabase.VendasForaPeriodo
                .Join(_virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(x => getPeriodo(x.venda.Emissao), x => x.vendaProduto)
                .Select(g => new
                {
                    Periodo = g.Key,
                    QuantidadeMedia = CalculadoraKPI.QuantidadeMediaPorPedido(g)
                })
                .ToDictionary(x => x.Periodo, x => (object)x.QuantidadeMedia);
        }
        /// <summary>
        /// Same join-and-group as the database version, applied to the supplied lists with no date
        /// filter.
        /// </summary>
        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo, List<VirtualDatabase.DataModel.Venda> vendas, List<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            return vendas
                .Join(vendasProdutos,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(x => getPeriodo(x.venda.Emissao), x => x.vendaProduto)
                .Select(g => new
                {
                    Periodo = g.Key,
                    QuantidadeMedia = CalculadoraKPI.QuantidadeMediaPorPedido(g)
                })
                .ToDictionary(x => x.Periodo, x => (object)x.QuantidadeMedia);
        }

        /// <summary>
        /// Help text built from the shared total format, so a total of 2.5 reads as 2.50 in the
        /// sentence.
        /// </summary>
        public string GetAjudaTotal(double total) => $"Cada pedido tem, em média, {FormatoTotal(total)} de quantidade.";

        /// <summary>
        /// No help text is given for per-period or per-client averages; both return an empty
        /// string.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) { return ""; }
        public string GetAjudaMediaPorCliente(double total) { return ""; }
    }
}
