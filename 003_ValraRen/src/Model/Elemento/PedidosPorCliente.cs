/*
 * Exposes the orders-per-client KPI as a numeric element that can be chosen for selection, with
 * every calculation delegated to CalculadoraKPI. Totals come from the injected database as a
 * whole, from a date range, or from sale lists the caller supplies. Per-entity results let the
 * filter element group the sales and then compute the KPI for each group. Per-period results group
 * sales by a caller-supplied date-to-period mapper and pass the counts of distinct sale IDs and
 * distinct client IDs to the calculator.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Services;
using ValraRen.Views.Controls;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class PedidosPorCliente : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Source for the overloads that take no sale list; the overloads that take lists work only
        /// on what they are given.
        /// </summary>
        private readonly Database _virtualDatabase;
        public eTipoSelecao TipoElemento => eTipoSelecao.PedidosPorCliente;
        public Cyreren.Services.Model.eTipo? TipoBanco => null;
        public string NomeSingular => "Pedidos por cliente";
        public string NomePlural => "Pedidos por cliente";
        public string Sigla => NomePlural;
        /// <summary>
        /// Looked up in application resources on every read, and FindResource throws if the key is
        /// missing.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconePedidosPorCliente");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconePedidosPorCliente");
        public bool PermiteHistorico => false;
        public bool PermiteFiltroDados => false;
        /// <summary>
        /// "N1" gives one decimal with culture-specific group separators, so 1234.56 shows as
        /// "1,234.6" under an English culture.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => valor.ToString("N1");
        public Func<double, string> FormatoMedia => valor => valor.ToString("N1");
        public Type Type => typeof(double);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public bool RankingInvertido => false;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIClientes;
        public bool PossuiAcesso => true;
        public string Descricao => "Quantidade média de pedidos realizados por cada cliente da carteira";

        public PedidosPorCliente(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public double GetTotal() => (double)CalculadoraKPI.PedidosPorCliente(_virtualDatabase);

        /// <summary>
        /// Defaults todasAsVendas to false.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (double)CalculadoraKPI.PedidosPorCliente(_virtualDatabase, dataInicial, dataFinal, todasAsVendas);

        /// <summary>
        /// Computes from the supplied sales instead of the database.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) => (double)CalculadoraKPI.PedidosPorCliente(vendas);

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);

        /// <summary>
        /// The filter element decides how sales are split into entities. Each entity's sales yield
        /// their own KPI value, which is boxed to object to match the dictionary type of the shared
        /// interface.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento.GetVendasPorEntidade(todasAsVendas).Select(x => new { Entidade = x.Key, PedidosPorCliente = CalculadoraKPI.PedidosPorCliente(x.Value) })
                                                               .ToDictionary(x => x.Entidade, x => (object)x.PedidosPorCliente);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x => new { Entidade = x.Key, PedidosPorCliente = CalculadoraKPI.PedidosPorCliente(x.Value) })
                                                                                       .ToDictionary(x => x.Entidade, x => (object)x.PedidosPorCliente);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetVendasPorEntidade(vendas, vendasProdutos).Select(x => new { Entidade = x.Key, PedidosPorCliente = CalculadoraKPI.PedidosPorCliente(x.Value) })
                                                                        .ToDictionary(x => x.Entidade, x => (object)x.PedidosPorCliente);
        }

        /// <summary>
        /// Sale IDs and client IDs are made distinct within each period. For example, sales 1 and 2
        /// from client A plus sale 3 from client B pass 3 orders and 2 clients. Periods with no
        /// sales are absent from the result. GroupBy merges equal Periodo keys, so ToDictionary
        /// gets one entry per period.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas.GroupBy(venda => getPeriodo(venda.Emissao), venda => new { VendaID = venda.ID, ClienteID = venda.ClienteID })
                                          .Select(g => new { Periodo = g.Key, PedidosPorCliente = CalculadoraKPI.PedidosPorCliente(g.Select(x => x.VendaID).Distinct().Count(), g.Select(x => x.ClienteID).Distinct().Count()) })
                                          .ToDictionary(x => x.Periodo, x => (object)x.PedidosPorCliente);
        }

        /// <summary>
        /// Reads VendasForaPeriodo rather than Vendas. Both bounds are inclusive, so a sale issued
        /// on dataFinal is counted.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return _virtualDatabase.VendasForaPeriodo.Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
                                                     .GroupBy(venda => getPeriodo(venda.Emissao), venda => new { VendaID = venda.ID, ClienteID = venda.ClienteID })
                                                     .Select(g => new { Periodo = g.Key, PedidosPorCliente = CalculadoraKPI.PedidosPorCliente(g.Select(x => x.VendaID).Distinct().Count(), g.Select(x => x.ClienteID).Distinct().Count()) })
                                                     .ToDictionary(x => x.Periodo, x => (object)x.PedidosPorCliente);
        }

        /// <summary>
        /// Same grouping over the caller's list. The value is still the orders-per-client KPI even
        /// though the projection names it LTV.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.GroupBy(venda => getPeriodo(venda.Emissao), venda => new { VendaID = venda.ID, ClienteID = venda.ClienteID })
                         .Select(g => new { Periodo = g.Key, LTV = CalculadoraKPI.PedidosPorCliente(g.Select(x => x.VendaID).Distinct().Count(), g.Select(x => x.ClienteID).Distinct().Count()) })
                         .ToDictionary(x => x.Periodo, x => (object)x.LTV);
        }

        /// <summary>
        /// The plural "s" is dropped only when total is exactly 1. A total of 1.04 prints as "1.0"
        /// but still reads "pedidos".
        /// </summary>
        public string GetAjudaTotal(double total) => $"Cada cliente realizou, em média, {FormatoTotal(total)} pedido{(total != 1 ? "s" : "")} no período.";

        /// <summary>
        /// No help text is given for the average per period.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => "";

        /// <summary>
        /// No help text is given for the average per client.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total) => "";
    }
}
