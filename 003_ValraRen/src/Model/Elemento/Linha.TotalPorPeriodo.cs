/*
 * Counts how many distinct product lines were sold in each period, reading either the virtual
 * database or sale lists passed in by the caller, and builds help sentences for these totals. Each
 * count query joins sales to their sale items and then to products, groups each product's LinhaID
 * under the period that getPeriodo returns for the sale's Emissao date, and counts the distinct
 * IDs per group. The help texts choose the singular or plural name of the element from the value
 * they receive.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Agrupamento superior de produtos. Linha de prosecco, linha Balsamo
    /// </summary>
    public partial class Linha : IElemento, IElementoFiltro
    {
        /// <summary>Retorna as linhas e os clientes das vendas submetidas</summary>
        /// <returns>Elemento(Entidade) e o Cliente</returns>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Joins lines through products to the given sale items, sales and clients. A line and
            // client pair appears once for each matching sale item and is not deduplicated. Items
            // whose product, sale or client is missing from these collections drop out of the
            // inner joins.
            var clientesEmQuestao = from linha in _virtualDatabase.LinhasForaPeriodo
                                    join produto in _virtualDatabase.ProdutosForaPeriodo on linha.ID equals produto.LinhaID
                                    join vendaProduto in vendasProdutos on produto.ID equals vendaProduto.ProdutoID
                                    join venda in vendas on vendaProduto.VendaID equals venda.ID
                                    join cliente in _virtualDatabase.ClientesForaPeriodo on venda.ClienteID equals cliente.ID
                                    select ((Entidade)linha, cliente);
            // The query is deferred, so it runs again each time the result is enumerated.
            return clientesEmQuestao;
        }

        /// <inheritdoc />
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return (from vendaValida in _virtualDatabase.Vendas
                    join vendaValidaProduto in _virtualDatabase.VendasProduto on vendaValida.ID equals vendaValidaProduto.VendaID
                    join produto in _virtualDatabase.Produtos on vendaValidaProduto.ProdutoID equals produto.ID
                    let periodo = getPeriodo(vendaValida.Emissao)
                    group produto.LinhaID by periodo into g
                    select new
                    {
                        // Grouping uses Periodo's equality, so getPeriodo must return equal values
                        // for dates in the same period. Group keys are unique, so ToDictionary
                        // meets no duplicate key.
                        Periodo = g.Key,
                        Linhas = g.Distinct().Count()
                    }).ToDictionary(x => x.Periodo,
                                    x => (object)x.Linhas);
        }

        /// <inheritdoc />
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Both bounds are inclusive, and the filter comes before getPeriodo, so it is called
            // only for dates in range. If dataInicial is after dataFinal, the dictionary is empty.
            return (from vendaForaPerido in _virtualDatabase.VendasForaPeriodo
                    join vendaForaPeridoProduto in _virtualDatabase.VendasProdutoForaPeriodo on vendaForaPerido.ID equals vendaForaPeridoProduto.VendaID
                    join produto in _virtualDatabase.ProdutosForaPeriodo on vendaForaPeridoProduto.ProdutoID equals produto.ID
                    where vendaForaPerido.Emissao >= dataInicial && vendaForaPerido.Emissao <= dataFinal
                    let periodo = getPeriodo(vendaForaPerido.Emissao)
                    group produto.LinhaID by periodo into g
                    select new
                    {
                        Periodo = g.Key,
                        Linhas = g.Distinct().Count()
                    }).ToDictionary(x => x.Periodo,
                                    x => (object)x.Linhas);
        }

        /// <summary>
        ///     Total por periodo de memória (e não a partir da db)
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Sales and items come from the caller's lists, but products still come from
            // ProdutosForaPeriodo. Items whose product is not found there are left out of the
            // count.
            return (from vendaForaPeriodo in vendas
                    join vendaFroPeriodoProduto in vendasProdutos on vendaForaPeriodo.ID equals
                        vendaFroPeriodoProduto.VendaID
                    join produto in _virtualDatabase.ProdutosForaPeriodo on vendaFroPeriodoProduto.ProdutoID equals produto.ID
                    let periodo = getPeriodo(vendaForaPeriodo.Emissao)
                    group produto.LinhaID by periodo into g
                    select new
                    {
                        Periodo = g.Key,
                        Linhas = g.Distinct().Count()
                    }).ToDictionary(x => x.Periodo,
                                    x => (object)x.Linhas);
        }

        public string GetAjudaTotal(double total)
        {
            // Only a total of exactly 1 takes the singular name, so 0 and 1.5 take the plural.
            var singularOrPlural = total == 1 ? NomeSingular : NomePlural;
            return $"Houve vendas de {FormatoTotal(total)} {singularOrPlural.ToLower()} no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            var nomeElemento = total == 1 ? NomeSingular : NomePlural;
            // nomePeriodo is inserted as given after "por".
            return $"Há vendas de {FormatoMedia(total)} {nomeElemento.ToLower()} por {nomePeriodo}, em média.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            var nomeElemento = total == 1 ? NomeSingular : NomePlural;
            return $"Cada cliente compra, em média, {FormatoMedia(total)} {nomeElemento.ToLower()}.";
        }
    }
}
