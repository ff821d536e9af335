/*
 * Counts and lists, per entity, what is reached by joining groups to products and then to
 * sale-product rows. GetClientesPorEntidade walks group, product, sale product, sale and client.
 * The GetTotalPorEntidade overloads count distinct groups per entity that the filter element
 * supplies, with false as the default for todasAsVendas.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Grupo : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<ValraRen.VirtualDatabase.DataModel.Venda> vendas, IEnumerable<ValraRen.VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // A client appears once for each matching sale-product row, so repeats are kept.
            // Groups with no such rows get no key.
            return (from entidade in _virtualDatabase.GruposForaPeriodo
                    join produto in _virtualDatabase.ProdutosForaPeriodo on entidade.ID equals produto.GrupoID
                    join vendaProduto in vendasProdutos on produto.ID equals vendaProduto.ProdutoID
                    join venda in vendas on vendaProduto.VendaID equals venda.ID
                    join cliente in _virtualDatabase.ClientesForaPeriodo on venda.ClienteID equals cliente.ID
                    group cliente by entidade into g
                    select new
                    {
                        Grupo = g.Key,
                        Clientes = from x in g
                                   select x
                    })
                .ToDictionary(x => (Entidade)x.Grupo, x => x.Clientes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // When todasAsVendas is true, the full group and product sets replace the default
            // ones.
            IEnumerable<ValraRen.VirtualDatabase.DataModel.Grupo> grupos = todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.Grupos;
            IEnumerable<ValraRen.VirtualDatabase.DataModel.Produto> produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

            return (from grupo in grupos
                    join produto in produtos on grupo.ID equals produto.GrupoID
                    join entidade in elemento.GetQueryVendasProdutos(todasAsVendas) on produto.ID equals entidade.Item2.ProdutoID
                    group grupo by entidade.Item1 into g
                    select new
                    {
                        Elemento = g.Key,
                        Grupos = (from x in g
                                  select x.ID).Distinct().Count()
                    })
                .ToDictionary(x => x.Elemento, x => (object)x.Grupos);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false for todasAsVendas.
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
    }
}
