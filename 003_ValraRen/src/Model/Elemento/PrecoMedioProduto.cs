/*
 * Exposes the average product price indicator: display metadata (icon, colour, currency format,
 * category) plus calculations that all hand sale product lines to CalculadoraKPI.PrecoMedio. The
 * overloads differ only in which lines they pass: those of the injected Database, a date range,
 * caller-supplied lists, lines grouped per entity by an IElementoFiltro, or lines joined to their
 * sales and grouped by a caller-defined period. The Database given to the constructor also decides
 * PossuiAcesso.
 */
using ClosedXML.Excel;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class PrecoMedioProduto : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Assigned only in the constructor and read by PossuiAcesso, the GetTotal overloads
        /// without lists and the first two GetTotalPorPeriodo overloads.
        /// </summary>
        private readonly Database _virtualDatabase;

        public eTipoSelecao TipoElemento => eTipoSelecao.PrecoMedioProduto;
        public eTipo? TipoBanco => null;
        public string NomeSingular => "Preço médio de produto";
        public string NomePlural => "Preço médio de produto";
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconePrecoMedioPorProduto");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconePrecoMedioPorProduto");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => false;
        /// <summary>
        /// The C format uses the current culture's currency symbol and decimals, so 12.5 shows as
        /// R$ 12,50 under pt-BR.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => $"{valor:C}";
        public Func<double, string> FormatoMedia => valor => $"{valor:C}";

        /// <summary>
        /// GetTotal casts PrecoMedio's result to double, but the per-entity and per-period
        /// dictionaries box that result uncast, so their values are not doubles.
        /// </summary>
        public Type Type => typeof(decimal);

        public bool RankingInvertido => false;

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIVendas;

        public bool PossuiAcesso => _virtualDatabase.PossuiValor;

        public string Descricao => "Preço médio de cada produto vendido";
        public string Sigla => $"P.M. de produto";

        public PrecoMedioProduto(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public double GetTotal() => (double)CalculadoraKPI.PrecoMedio(_virtualDatabase);

        /// <summary>
        /// Passes todasVendas as false to the full overload.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas) => (double)CalculadoraKPI.PrecoMedio(_virtualDatabase, dataInicial, dataFinal, todasVendas);

        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) => (double)CalculadoraKPI.PrecoMedio(vendasProdutos);

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);

        /// <summary>
        /// Each entity's product lines go to PrecoMedio separately, giving one value per entity.
        /// ToDictionary throws if the same entity key appears twice.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) => elemento.GetVendasProdutosPorEntidade(todasAsVendas)
                    .Select(x => new { Elemento = x.Key, PrecoMedioProduto = CalculadoraKPI.PrecoMedio(x.Value) })
                    .ToDictionary(x => x.Elemento, y => (object)y.PrecoMedioProduto);

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                    .Select(x => new { Elemento = x.Key, PrecoMedioProduto = CalculadoraKPI.PrecoMedio(x.Value) })
                    .ToDictionary(x => x.Elemento, y => (object)y.PrecoMedioProduto);

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                    .Select(x => new { Elemento = x.Key, PrecoMedioProduto = CalculadoraKPI.PrecoMedio(x.Value) })
                    .ToDictionary(x => x.Elemento, y => (object)y.PrecoMedioProduto);

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // The inner join on ID = VendaID drops sales that have no product lines and lines that
            // have no matching sale, so periods without joined lines are absent from the result.
            // For example, sales on 5 and 20 January with 2 and 3 lines, which getPeriodo maps to
            // one January period, form one group of 5 lines passed to PrecoMedio.
            Dictionary<Periodo, object> result = _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new { Periodo = g.Key, PrecoMedioProduto = CalculadoraKPI.PrecoMedio(g) })
                .ToDictionary(x => x.Periodo, y => (object)y.PrecoMedioProduto);
            return result;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Reads VendasForaPeriodo and VendasProdutoForaPeriodo rather than Vendas and
            // VendasProduto, then keeps only sales whose Emissao lies within both bounds
            // inclusive. If dataInicial is after dataFinal, nothing passes and the dictionary is
            // empty.
            Dictionary<Periodo, object> result = _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new { Periodo = g.Key, PrecoMedioProduto = CalculadoraKPI.PrecoMedio(g) })
                .ToDictionary(x => x.Periodo, y => (object)y.PrecoMedioProduto);
            return result;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Uses the same join and grouping as the database overload, but over the supplied
            // lists, so the caller decides which sales and lines count.
            Dictionary<Periodo, object> result = vendas.Join(vendasProdutos,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new { Periodo = g.Key, PrecoMedioProduto = CalculadoraKPI.PrecoMedio(g) })
                .ToDictionary(x => x.Periodo, y => (object)y.PrecoMedioProduto);
            return result;
        }

        /// <summary>
        /// Formats the amount through FormatoTotal so the help text matches the displayed total.
        /// </summary>
        public string GetAjudaTotal(double total) => $"O preço médio de produto vendido no período foi de {FormatoTotal(total)}.";

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => "";


        public string GetAjudaMediaPorCliente(double total) => "";
    }
}
