using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo5 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Realiza uma query nos ProdutosCampos5Venda no VirtualDatabase, para ser utilizado em Graficos, usando x/y e possivelmente z
        /// </summary>
        /// <param name="dataInicial">Data inicial do periodo</param>
        /// <param name="dataFinal">Data final do periodo</param>
        /// <param name="todasAsVendas">Filtros da tela possuem os status de Venda todos selecionados</param>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            //Setar em qual coluna de cada tabela os dados serão procurados
            var query = ((!todasAsVendas) ? _virtualDatabase.ProdutosCampos5ForaPeriodo
                                          : _virtualDatabase.TodosProdutosCampos5)
                .Join((!todasAsVendas) ? _virtualDatabase.ProdutosForaPeriodo
                                       : _virtualDatabase.TodosProdutos,
                ProdutoCampo5 => ProdutoCampo5.ID,
                produto => produto.Campo5ID,
                (ProdutoCampo5, produto) => new { ProdutoCampo5, produto })
                .Join((!todasAsVendas) ? _virtualDatabase.VendasProdutoForaPeriodo
                                       : _virtualDatabase.TodasVendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto })
                .Join((!todasAsVendas) ? _virtualDatabase.VendasForaPeriodo
                                       : _virtualDatabase.TodasVendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => ((Entidade)a.a.a.ProdutoCampo5, a.a.vendaProduto));

            return query;
        }

        /// <summary>
        /// Pairs each ProdutoCampo5 with the sale items of the given sales, starting from the field
        /// table rather than from vendas. A sale item whose sale is not in vendas is dropped, and a
        /// product with no Campo5 match yields nothing. The joins are inner joins, so duplicate IDs
        /// in any input yield one tuple per match.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            //nao usar vendas.Join pq um produto pode ter multiplos campo5 compartilhados (outros group by teriam esse problema tambem)
            var query = _virtualDatabase.ProdutosCampos5ForaPeriodo.Join(_virtualDatabase.ProdutosForaPeriodo,
                ProdutoCampo5 => ProdutoCampo5.ID,
                produto => produto.Campo5ID,
                (ProdutoCampo5, produto) => new { ProdutoCampo5, produto })
                .Join(vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto })
                .Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => ((Entidade)a.a.ProdutoCampo5, a.vendaProduto));

            // Deferred as well; the caller's vendas and vendasProdutos are read at enumeration
            // time, not now.
            return query;
        }

        /// <summary>
        /// Realiza uma query nos Clientes no VirtualDatabase, para ser utilizado em Graficos, usando x/y e possivelmente z
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() => GetQueryClientes(false);
    }
}
