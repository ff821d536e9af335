using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Subgrupo : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            // Which rows take part is decided by options when it resolves each table against
            // _virtualDatabase.
            var (vendas, vendasProduto) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);
            var grupos = options.GetTabela<VirtualDatabase.DataModel.Subgrupo>(_virtualDatabase);
            var produtos = options.GetTabela<VirtualDatabase.DataModel.Produto>(_virtualDatabase);

            // Inner joins drop subgroups with no sold products, so those subgroups are absent from
            // the dictionary. A sale is listed once per matching sale line, so a sale with two
            // products of one subgroup appears twice under that subgroup.
            return grupos.Join(produtos, grupo => grupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto })
                         .Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto })
                         .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                         .Select(p => new { p.a.a.subgrupo, p.venda })
                         .GroupBy(x => x.subgrupo)
                         .Select(g => new { Subgrupo = g.Key, Vendas = g.Select(x => x.venda) })
                         .ToDictionary(x => (Entidade)x.Subgrupo, x => x.Vendas);

        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            // With no argument, the default collections are used.
            return GetVendasPorEntidade(false);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {

            // One flag drives all four tables, so full and default collections are never mixed in
            // one query.
            var grupos = todasAsVendas ? _virtualDatabase.TodosSubgrupos : _virtualDatabase.Subgrupos;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

            var gruposProdutos = grupos.Join(produtos, grupo => grupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto });

            var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            var gruposVendas = gruposProdutos.Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            // This is the same join, group and dictionary chain as the options overload, so both
            // produce the same result shape.
            return gruposVendas.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                               .Select(p => new { p.a.a.subgrupo, p.venda })
                               .GroupBy(x => x.subgrupo)
                               .Select(g => new { Subgrupo = g.Key, Vendas = g.Select(x => x.venda) })
                               .ToDictionary(x => (Entidade)x.Subgrupo, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false, the same default-collection choice as the parameterless overload.
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
