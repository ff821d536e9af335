/*
 * Builds brand-level sales queries by linking each brand to its products, their sale lines and the
 * sales that own those lines. Each result row pairs the brand, typed as Entidade, with one
 * VendaProduto. The first overload reads every source from the virtual database and filters by
 * emission date. The second overload joins sales and sale lines passed in by the caller, with no
 * date filter.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Marca : IElemento, IElementoFiltro
    {
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(
            DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The same flag selects either the full sets or the ForaPeriodo sets for brands,
            // products, sale lines and sales alike.
            var marcas = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.MarcasForaPeriodo;

            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            // These are inner joins, so rows with no matching key are dropped, and a brand with
            // three products yields three pairs.
            var marcasProdutos = marcas.Join(
                produtos,
                marca => marca.ID,
                produto => produto.MarcaID,
                (marca, produto) => (marca, produto));

            var vendasProduto = todasAsVendas ?
                _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            var marcasProdutosVendasProduto = marcasProdutos.Join(
                vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => (a, vendaProduto));

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var registros = marcasProdutosVendasProduto.Join(
                vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => (a, venda))
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => (((Entidade)a.a.a.marca, a.a.vendaProduto)));

            return registros;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(
            IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var marcasProdutos = _virtualDatabase.MarcasForaPeriodo.Join(
                _virtualDatabase.ProdutosForaPeriodo,
                marca => marca.ID,
                produto => produto.MarcaID,
                (marca, produto) => (marca, produto));

            var marcasProdutosVendasProduto = marcasProdutos.Join(
                vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => (a, vendaProduto));

            // The sale only filters here: sale lines whose VendaID is missing from vendas are
            // dropped, and the sale itself is not returned.
            var registros = marcasProdutosVendasProduto.Join(
                vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => (((Entidade)a.a.marca, a.vendaProduto)));

            return registros;
        }

        /// <summary>
        /// The parameterless overload passes false to GetQueryClientes.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() => GetQueryClientes(false);
    }
}
