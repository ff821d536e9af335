using System.Collections.Frozen;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Grupo : IElemento, IElementoFiltro
    {
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            // The same flag picks all four collections, so the joins never mix full and narrower
            // sets.
            var grupos = todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.Grupos;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

            var gruposProdutos = grupos.Join(produtos, grupo => grupo.ID, produto => produto.GrupoID, 
                (grupo, produto) => new { grupo, produto });

            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
                        
            // A product with no sale items drops out here, because `Join` is an inner join; a
            // group with no sales therefore yields no pairs.
            var gruposProdutosVendasProduto = gruposProdutos.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var gruposProdutosVendas = gruposProdutosVendasProduto.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
                (a, venda) => new { a, venda });

            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            var gruposProdutosVendasClientes = gruposProdutosVendas.Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID,
                (a, cliente) => new { a, cliente });

            // Grouping by the (group, client) key removes repeats: a client who bought three
            // products of one group yields one pair. Only the keys are read, not the grouped
            // sales.
            var query = gruposProdutosVendasClientes.GroupBy(a => new { a.a.a.a.grupo, a.cliente }, a => a.a.venda)
                .Select(g => ((Entidade)g.Key.grupo, g.Key.cliente));

            return query;
        }
        
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Defaults to the `ForaPeriodo` collections rather than the full ones.
            return GetQueryClientes(dataInicial, dataFinal, false);
        }
        
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var grupos = todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.GruposForaPeriodo;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            var gruposProdutos = grupos.Join(produtos, grupo => grupo.ID, produto => produto.GrupoID,
                (grupo, produto) => new { grupo, produto });
                        
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
                        
            var gruposProdutosVendasProduto = gruposProdutos.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var gruposProdutosVendas = gruposProdutosVendasProduto.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
                (a, venda) => new { a, venda });

            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            var gruposProdutosVendasClientes = gruposProdutosVendas.Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID,
                (a, cliente) => new { a, cliente });
            
            // Both bounds are inclusive, so with equal `dataInicial` and `dataFinal` only sales
            // from that one day count. `Distinct` then collapses repeated (group, client) tuples
            // in place of the grouping used above.
            var query = gruposProdutosVendasClientes.Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .Select(a => ((Entidade)a.a.a.a.grupo, a.cliente)).Distinct();

            return query;
        }
    }
}
