/*
 * Counts, for each period, how many distinct states had sales, and builds the help sentences shown
 * with those counts. Each overload joins sales to clients and clients to cities by ID, groups by
 * the period that the caller's getPeriodo function assigns to each sale's emission date, and
 * counts distinct EstadoID values per group. The overloads differ only in which sales and lookup
 * tables they read.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class Estado : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Inner joins drop sales whose client or city is not found, and periods with no matching
        /// sale are absent from the result. Example: a month with sales in cities of states 1, 1
        /// and 2 maps to 2, boxed as object.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) =>
            _virtualDatabase.Vendas
                .Join(
                    _virtualDatabase.Clientes,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente })
                .Join(
                    _virtualDatabase.Cidades,
                    a => a.cliente.CidadeID,
                    cidade => cidade.ID,
                    (a, cidade) => new { a, cidade })
                .GroupBy(
                    a => getPeriodo(a.a.venda.Emissao),
                    a => a.cidade.EstadoID)
                .Select(g => new { Periodo = g.Key, Estado = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Estado);

        /// <summary>
        /// Reads the ForaPeriodo tables and keeps only sales emitted between dataInicial and
        /// dataFinal, both ends included.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) =>
            _virtualDatabase.VendasForaPeriodo
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente })
                .Join(
                    _virtualDatabase.CidadesForaPeriodo,
                    a => a.cliente.CidadeID,
                    cidade => cidade.ID,
                    (a, cidade) => new { a, cidade })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .GroupBy(
                    a => getPeriodo(a.a.venda.Emissao),
                    a => a.cidade.EstadoID)
                .Select(g => new { Periodo = g.Key, Estado = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Estado);

        /// <summary>
        /// Takes the sales from the caller's list but resolves clients and cities through the
        /// ForaPeriodo tables.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) =>
            vendas
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente })
                .Join(
                    _virtualDatabase.CidadesForaPeriodo,
                    a => a.cliente.CidadeID,
                    cidade => cidade.ID,
                    (a, cidade) => new { a, cidade })
                .GroupBy(
                    a => getPeriodo(a.a.venda.Emissao),
                    a => a.cidade.EstadoID)
                .Select(g => new { Periodo = g.Key, Estado = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Estado);

        /// <summary>
        /// Any total other than exactly 1, including 0 or 1.5, selects the plural name, which is
        /// then lowercased.
        /// </summary>
        public string GetAjudaTotal(double total) => $"Houve vendas em {FormatoTotal(total)} {((total != 1) ? NomePlural : NomeSingular).ToLower()} no período.";
        /// <summary>
        /// nomePeriodo is inserted as given after "por", so the caller supplies its wording.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"Há vendas em {FormatoMedia(total)} {((total != 1) ? NomePlural : NomeSingular).ToLower()} por {nomePeriodo}, em média.";
        public string GetAjudaMediaPorCliente(double total) => "";
    }
}
