/*
 * Pairs each sold product line with the state of the customer who bought it, by joining states to
 * cities, cities to customers, customers to sales and sales to product lines. A flag picks the
 * full tables when true; when false, the plain overload reads the current selection and the date
 * overloads read the "ForaPeriodo" collections. The date overloads also keep only sales issued
 * within the range. Every result is a deferred query, so it reads the collections again on each
 * enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Estado : IElemento, IElementoFiltro
    {
        /// <summary>
        /// All five sources come from the same flag, so states, cities, customers, sales and
        /// product lines never mix the full tables with the current selection. There is no date
        /// filter here. Every join is an inner join, so a product line whose sale, customer, city
        /// or state is missing from the chosen set is dropped. Example: one state with one city,
        /// one customer and two sales of three lines each yields six pairs, all carrying that
        /// state.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) =>
            from estadoCidade in from estado in todasAsVendas ? _virtualDatabase.TodosEstados : _virtualDatabase.Estados
                                 join cidade in todasAsVendas ? _virtualDatabase.TodasCidades : _virtualDatabase.Cidades on
                                     estado.ID equals cidade.EstadoID
                                 select new { estado, cidade }
            join cliente in todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes on estadoCidade.cidade.ID
                equals cliente.CidadeID
            join venda in todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas on cliente.ID equals
                venda.ClienteID
            join vendaProduto in todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto on
                venda.ID equals vendaProduto.VendaID
            select ((Entidade)estadoCidade.estado, vendaProduto);

        /// <summary>
        /// Shorthand that never uses the full sets: it always reads the "ForaPeriodo" collections.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) =>
            GetQueryVendasProdutos(dataInicial, dataFinal, false);

        /// <summary>
        /// Both ends of the range are inclusive: a sale dated exactly dataInicial or dataFinal is
        /// kept. If dataInicial is after dataFinal the result is empty. When todasAsVendas is false
        /// the joins read the "ForaPeriodo" collections rather than the current selection, and the
        /// date filter is applied to those as well.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal,
            bool todasAsVendas) =>
            from estadoCidadeCliente in from estadoCidade in from estado in todasAsVendas
                                                                ? _virtualDatabase.TodosEstados
                                                                : _virtualDatabase.EstadosForaPeriodo
                                        join cidade in todasAsVendas
                                            ? _virtualDatabase.TodasCidades
                                            : _virtualDatabase.CidadesForaPeriodo on estado.ID equals cidade.EstadoID
                                        select new { estado, cidade }
                                        join cliente in todasAsVendas
                                            ? _virtualDatabase.TodosClientes
                                            : _virtualDatabase.ClientesForaPeriodo on estadoCidade.cidade.ID equals
                                            cliente.CidadeID
                                        select new { estadoCidade, cliente }
            join venda in todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo on
                estadoCidadeCliente.cliente.ID equals venda.ClienteID
            join vendaProduto in todasAsVendas
                ? _virtualDatabase.TodasVendasProduto
                : _virtualDatabase.VendasProdutoForaPeriodo on venda.ID equals vendaProduto.VendaID
            where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
            select ((Entidade)estadoCidadeCliente.estadoCidade.estado, vendaProduto);
    }
}
