/*
 * Computes an average-sales-value-per-month indicator over an in-memory sales database and exposes
 * it as a numeric element. Every figure comes from CalculadoraKPI.ValorMedioPorMes. The overloads
 * differ only in how they pick the data: the whole database, a date range, or lists the caller
 * supplies. They then break the result down per entity or per period by joining sale items to
 * their sales and grouping them. The injected database is the only state, and overloads without a
 * todasVendas flag pass false.
 */
using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class ValorMedioMes : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Read on every call rather than cached, so each result reflects whatever the database
        /// holds at the moment of the call.
        /// </summary>
        private readonly ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;
        public eTipoSelecao TipoElemento => eTipoSelecao.ValorMedioMes;
        public Cyreren.Services.Model.eTipo? TipoBanco => null;
        public string NomeSingular => "Valor médio por mês";
        public string NomePlural => "Valor médio por mês";
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValorMedioPorMes");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeValorMedioPorMes");
        public bool PermiteHistorico => false;
        public bool PermiteFiltroDados => false;
        /// <summary>
        /// The "C" format follows the current culture's currency symbol and decimals; FormatoMedia
        /// formats the same way.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => $"{valor:C}";
        public Func<double, string> FormatoMedia => valor => $"{valor:C}";
        public Type Type => typeof(decimal);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;
        public bool RankingInvertido => false;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIPeriodo;
        /// <summary>
        /// Access depends only on the database's PossuiValor flag.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.PossuiValor;
        public string Descricao => "Valor total em vendas por mês, em média";
        public string Sigla => "Valor por mês";

        public ValorMedioMes(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public double GetTotal()
        {
            return (double)CalculadoraKPI.ValorMedioPorMes(_virtualDatabase);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            // Gets the sales value for the range from a new Valor element over the same database,
            // then passes it with the range bounds to CalculadoraKPI, which turns it into a
            // monthly average.
            return (double)CalculadoraKPI.ValorMedioPorMes((decimal)new Valor(_virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas), dataInicial, dataFinal);
        }

        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // CalculadoraKPI takes sale items first and sales second, the reverse of this method's
            // parameter order.
            return (double)CalculadoraKPI.ValorMedioPorMes(vendasProdutos, vendas);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // The filter element yields (entidade, vendaProduto) pairs, and each item is matched
            // to its sale by VendaID.
            var query = elemento.GetQueryVendasProdutos(todasAsVendas);
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            // This is an inner join, so items whose sale is not in the chosen sale set drop out of
            // the result.
            return query.Join(vendas, query => query.vendaProduto.VendaID, venda => venda.ID, (query, venda) => new { query, venda })
                        .GroupBy(a => a.query.entidade, a => new { a.query.vendaProduto, a.venda }).Select(g => new
                        {
                            Elemento = g.Key,
                            ValorMedioMes = CalculadoraKPI.ValorMedioPorMes(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct())
                        }).ToDictionary(x => x.Elemento, x => (object)x.ValorMedioMes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var query = elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas);
            // Without todasAsVendas the sales come from VendasForaPeriodo, so the inclusive date
            // filter below is what limits them to the requested range.
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            return query.Join(vendas, query => query.vendaProduto.VendaID, venda => venda.ID, (query, venda) => new { query, venda })
                        .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                        .GroupBy(a => a.query.entidade, a => new { a.query.vendaProduto, a.venda }).Select(g => new
                        {
                            Elemento = g.Key,
                            ValorMedioMes = CalculadoraKPI.ValorMedioPorMes(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct())
                        }).ToDictionary(x => x.Elemento, x => (object)x.ValorMedioMes);
        }

        /// <summary>
        /// The caller's vendas is enumerated twice, once inside GetQueryVendasProdutos and again by
        /// the join.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetQueryVendasProdutos(vendas, vendasProdutos)
                        .Join(vendas, query => query.vendaProduto.VendaID, venda => venda.ID, (query, venda) => new { query, venda })
                        .GroupBy(a => a.query.entidade, a => new { a.query.vendaProduto, a.venda }).Select(g => new
                        {
                            Elemento = g.Key,
                            ValorMedioMes = CalculadoraKPI.ValorMedioPorMes(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct())
                        }).ToDictionary(x => x.Elemento, x => (object)x.ValorMedioMes);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // Each item is bucketed by the period that getPeriodo returns for its sale's issue
            // date. Sales are not de-duplicated here, so a sale with three items appears three
            // times in its group.
            return _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                        .GroupBy(a => getPeriodo(a.venda.Emissao), a => new { a.vendaProduto, a.venda }).Select(g => new
                        {
                            Periodo = g.Key,
                            ValorMedio = CalculadoraKPI.ValorMedioPorMes(g.Select(x => x.vendaProduto), g.Select(x => x.venda))
                        }).ToDictionary(x => x.Periodo, x => (object)x.ValorMedio);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Same grouping as above, but over the VendasForaPeriodo collections, narrowed to the
            // inclusive date range before grouping.
            return _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                        .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                        .GroupBy(a => getPeriodo(a.venda.Emissao), a => new { a.vendaProduto, a.venda }).Select(g => new
                        {
                            Periodo = g.Key,
                            ValorMedio = CalculadoraKPI.ValorMedioPorMes(g.Select(x => x.vendaProduto), g.Select(x => x.venda))
                        }).ToDictionary(x => x.Periodo, x => (object)x.ValorMedio);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Only sales and items that match each other in the two lists take part. A period with
            // no matching rows is absent from the dictionary rather than mapped to zero.
            return vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                        .GroupBy(a => getPeriodo(a.venda.Emissao), a => new { a.vendaProduto, a.venda }).Select(g => new
                        {
                            Periodo = g.Key,
                            ValorMedio = CalculadoraKPI.ValorMedioPorMes(g.Select(x => x.vendaProduto), g.Select(x => x.venda))
                        }).ToDictionary(x => x.Periodo, x => (object)x.ValorMedio);
        }

        public string GetAjudaTotal(double total)
        {
            // The help sentence wraps the formatted total in a fixed description.
            return "Há um total de " + FormatoTotal(total) + " em vendas por dia (exceto finais de semana).";
        }

        /// <summary>
        /// No help text is provided for the per-period average, so callers get an empty string.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        { return String.Empty; }

        public string GetAjudaMediaPorCliente(double total)
        {
            // Reuses FormatoTotal, so the per-client figure is shown as currency.
            return "Cada cliente compra, em média, " + FormatoTotal(total) + " por mês.";
        }
    }
}
