using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using DataModel = ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Grupo : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            // Sale and sale-product tables come from one call, so both rows of a pair are read
            // under the same options.
            var (vendas, vendasProduto) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);
            var grupos = options.GetTabela<DataModel.Grupo>(_virtualDatabase);
            var produtos = options.GetTabela<VirtualDatabase.DataModel.Produto>(_virtualDatabase);

            // Each sale-product row yields one element, so a sale listing two products of the same
            // group appears twice in that group's sequence.
            return grupos
                .Join(produtos, grupo => grupo.ID, produto => produto.GrupoID, (grupo, produto) => new { grupo, produto })
                .Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a.grupo, a.produto, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.grupo, a.produto, a.vendaProduto, venda })
                .GroupBy(a => a.grupo, a => a.venda)
                .Select(g => new { Grupo = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => x.Grupo as Entidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            // Defaults to the filtered collections.
            return GetVendasPorEntidade(false);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var grupos = !todasAsVendas ? _virtualDatabase.Grupos : _virtualDatabase.TodosGrupos;
            var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;

            var produtosDasVendasComGrupo = grupos
                .Join(produtos, grupo => grupo.ID, produto => produto.GrupoID, (grupo, produto) => new { grupo, produto });
            var produtosComGrupoDasVendas = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            var vendasProdutoComGrupo = produtosDasVendasComGrupo
                .Join(
                    produtosComGrupoDasVendas,
                    a => a.produto.ID,
                    vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new
                    {
                        a.grupo,
                        a.produto,
                        vendaProduto
                    });

            var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;

            return vendasProdutoComGrupo
                .Join(
                    vendas,
                    a => a.vendaProduto.VendaID,
                    venda => venda.ID,
                    (a, venda) => new
                    {
                        a.grupo,
                        a.produto,
                        a.vendaProduto,
                        venda
                    }
                )
                .GroupBy(a => a.grupo, a => a.venda)
                .Select(g => new { Grupo = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => x.Grupo as Entidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false as the third argument, matching the parameterless overload.
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
