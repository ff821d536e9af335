/*
 * Counts, per period, how many distinct clients had sales, and builds the help sentences shown
 * with those totals and averages. Sales are matched to clients, grouped by emission date, and
 * counted by CnpjInicio.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{

    public partial class ClienteAgrupado : IElemento, IElementoFiltro
    {

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // The inner join drops sales whose ClienteID has no client. Counting distinct
            // CnpjInicio means three March sales from clients sharing one CnpjInicio give March:
            // 1. Periods without sales get no key.
            return vendas.Join(
                    inner: _virtualDatabase.ClientesForaPeriodo,
                    outerKeySelector: venda => venda.ClienteID,
                    innerKeySelector: cliente => cliente.ID,
                    resultSelector: (venda, cliente) => (venda, cliente)
                )
                .GroupBy(
                    a => getPeriodo(a.venda.Emissao),
                    a => a.cliente.CnpjInicio
                ).Select(g => (Periodo: g.Key, Clientes: g.Distinct().Count())).ToDictionary(x => x.Periodo, x => (object)x.Clientes);
        }

        public string GetAjudaTotal(double total)
        {
            // Only a total of exactly 1 takes the singular; 0 or 1.5 take the plural.
            string nomeEntidade = total == 1 ? NomeSingular : NomePlural;
            return $"Houve vendas para {FormatoTotal(total)} {nomeEntidade.ToLower()} no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            string nomeEntidade = total == 1 ? NomeSingular : NomePlural;
            return $"Há vendas para {FormatoMedia(total)} {nomeEntidade.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// No help text for this average; returns an empty string.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total) => "";
    }
}
