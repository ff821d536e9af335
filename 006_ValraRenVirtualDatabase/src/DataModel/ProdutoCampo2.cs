using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    public class ProdutoCampo2 : Entidade
    {
        public override eTipo Tipo => eTipo.ProdutoCampo2;

        public override IEnumerable<Entidade> Lista(Database virtualDatabase)
            => virtualDatabase.ProdutosCampos2;

        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
            => virtualDatabase.TodosProdutosCampos2;

        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
        {
            // Only the query is built on the worker thread; LINQ joins are lazy, so the real
            // matching happens when the returned sequence is iterated.
            return await Task.Run(() =>
            {
                var vp1 = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
                var p1 = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
                var vp = vp1.Join(p1, vendasProdutos => vendasProdutos.ProdutoID, produtos => produtos.ID, (vendasProdutos, produtos) => new { vendasProdutos, produtos });
                var p = apenasFiltrados ? virtualDatabase.ProdutosCampos2 : virtualDatabase.TodosProdutosCampos2;
                return vp.Join(p, a => a.produtos.Campo2ID, campos2 => campos2.ID, (a, campos2) => new EntidadeVendaProduto
                {
                    Entidade = new ProdutoCampo2
                    {
                        ID = campos2.ID,
                        Nome = campos2.Nome
                    },
                    VendaProduto = a.vendasProdutos
                });
            });
        }

        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, System.DateOnly inicio, System.DateOnly fim)
        {
            return await Task.Run(() =>
            {
                var vp1 = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
                var v = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;
                var vv1 = vp1.Join(v, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID, (vendasProdutos, vendas) => new { vendasProdutos, vendas });
                var p1 = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
                var vvp = vv1.Join(p1, a => a.vendasProdutos.ProdutoID, produtos => produtos.ID, (a, produtos) => new { vendasProdutos = a.vendasProdutos, produtos = produtos, vendas = a.vendas });
                var p = apenasFiltrados ? virtualDatabase.ProdutosCampos2 : virtualDatabase.TodosProdutosCampos2;
                return vvp.Join(p, a => a.produtos.Campo2ID, campos2 => campos2.ID, (a, campos2) => new { vendasProdutos = a.vendasProdutos, produtos = a.produtos, vendas = a.vendas, campos2 = campos2 })
                .Where(a => a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim)
                .Select(a => new EntidadeVendaProduto
                {
                    Entidade = new ProdutoCampo2
                    {
                        ID = a.campos2.ID,
                        Nome = a.campos2.Nome
                    },
                    VendaProduto = a.vendasProdutos
                });
            });
        }

        /// <summary>
        /// The joins start from the Campo2 records, then go to products, then to the given items;
        /// apenasFiltrados affects only the first two collections.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
        {
            var p = apenasFiltrados ? virtualDatabase.ProdutosCampos2 : virtualDatabase.TodosProdutosCampos2;
            var p1 = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
            var vp = p.Join(p1, produtoCampo2 => produtoCampo2.ID, produto => produto.Campo2ID,
                (produtoCampo2, produto) => new { produtoCampo2 = produtoCampo2, produto = produto });
            var vv = vp.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { produtoCampo2 = a.produtoCampo2, produto = a.produto, vendaProduto = vendaProduto });
            // The sale list filters the items by VendaID, and Entidade keeps the stored Campo2
            // object rather than building a new one, so several rows can share one instance.
            return vv.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new EntidadeVendaProduto { Entidade = a.produtoCampo2, VendaProduto = a.vendaProduto });
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
            => vendasProduto.Join(virtualDatabase.TodosProdutos, vendaProduto => vendaProduto.ProdutoID, produto => produto.ID, (vendaProduto, produto) => new { vendaProduto = vendaProduto, produto = produto })
            .Join(virtualDatabase.TodosProdutosCampos2, a => a.produto.Campo2ID, campo2 => campo2.ID, (a, campo2) => campo2)
            .Distinct();

        /// <summary>
        /// Creates an independent ProdutoCampo2 that holds the same ID, Nome and both visibility
        /// flags, so setting flags on the copy does not change the source.
        /// </summary>
        public override Entidade Clone()
            => new ProdutoCampo2
            {
                ID = ID,
                Nome = Nome,
                Visivel = Visivel,
                VisivelForaDoPeriodo = VisivelForaDoPeriodo
            };

        /// <summary>
        /// Delegates to the overload that takes only sale items and discards vendas, so sales
        /// outside the list do not restrict the result.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
            => Lista(virtualDatabase, vendasProduto);
    }
}
