/*
 * Links each sale line to its product's Campo5 record by chaining in-memory LINQ inner joins over
 * the Database collections. Every query picks the filtered or the full collection for each source
 * according to apenasFiltrados. It joins line to product by ProdutoID and product to Campo5 by
 * Campo5ID, then pairs the Campo5 with the line in an EntidadeVendaProduto. The Lista overloads
 * return the distinct Campo5 records reached from a set of lines, and Clone copies the entity's
 * own fields.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class ProdutoCampo5 : Entidade
{
    public override eTipo Tipo => eTipo.ProdutoCampo5;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase)
    {
        return virtualDatabase.ProdutosCampos5;
    }

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
    {
        return virtualDatabase.TodosProdutosCampos5;
    }

    /// <summary>
    /// The inner joins drop any line whose product or Campo5 is missing from the chosen
    /// collections. Sales are not joined here, so a line is kept even without a matching Venda.
    /// Example: a line with ProdutoID 7, where product 7 has Campo5ID 3, yields an entry whose
    /// Entidade has ID 3 and that Campo5's Nome.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        return await Task.Run(() =>
        {
            var vendasProdutos = (apenasFiltrados) ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var produtos = (apenasFiltrados) ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;

            var vendasProdutosProdutos = vendasProdutos.Join(
                produtos,
                vendasProdutos => vendasProdutos.ProdutoID,
                produtos => produtos.ID,
                (vendasProdutos, produtos) => new { vendasProdutos, produtos }
            );

            var produtosCampos5 = (apenasFiltrados) ? virtualDatabase.ProdutosCampos5 : virtualDatabase.TodosProdutosCampos5;

            var resultado = vendasProdutosProdutos.Join(
                produtosCampos5,
                a => a.produtos.Campo5ID,
                campos5 => campos5.ID,
                (a, campos5) => new EntidadeVendaProduto
                {
                    Entidade = new ProdutoCampo5
                    {
                        ID = campos5.ID,
                        Nome = campos5.Nome
                    },
                    VendaProduto = a.vendasProdutos
                }
            );

            return resultado;
        });
    }

    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        return await Task.Run(() =>
        {
            var vendasProdutos = (apenasFiltrados) ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var vendas = (apenasFiltrados) ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;

            // Sales are joined here only so that their Emissao can be tested against the period.
            var vendasProdutosVendas = vendasProdutos.Join(vendas, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID, (vendasProdutos, vendas) => new { vendasProdutos, vendas });

            var produtos = (apenasFiltrados) ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;

            var vendasProdutosProdutos = vendasProdutosVendas.Join(produtos, a => a.vendasProdutos.ProdutoID, produtos => produtos.ID, (a, produtos) => new { a, produtos });

            var produtosCampos5 = (apenasFiltrados) ? virtualDatabase.ProdutosCampos5 : virtualDatabase.TodosProdutosCampos5;

            var resultado = vendasProdutosProdutos.Join(produtosCampos5, a => a.produtos.Campo5ID, campos5 => campos5.ID, (a, campos5) => new { a, campos5 })
                 .Where(a => a.a.a.vendas.Emissao >= inicio && a.a.a.vendas.Emissao <= fim)
                .Select(a => new EntidadeVendaProduto
                {
                    Entidade = new ProdutoCampo5
                    {
                        ID = a.campos5.ID,
                        Nome = a.campos5.Nome
                    },
                    VendaProduto = a.a.a.vendasProdutos
                }
           );

            return resultado;
        });
    }

    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        var produtosCampos5 = (apenasFiltrados) ? virtualDatabase.ProdutosCampos5 : virtualDatabase.TodosProdutosCampos5;
        var produtos = (apenasFiltrados) ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;

        // The chain starts from the Campo5 records and walks to product, then to the supplied
        // lines, then to the supplied sales. The last join only keeps lines whose VendaID appears
        // in vendas. Unlike the async overloads, Entidade is the stored Campo5 object itself, not
        // a copy.
        var resultado = produtosCampos5.Join(produtos, produtoCampo5 => produtoCampo5.ID, produto => produto.Campo5ID, (produtoCampo5, produto) => new { produtoCampo5, produto })
               .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto })
               .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new EntidadeVendaProduto { Entidade = a.a.produtoCampo5, VendaProduto = a.vendaProduto });

        return resultado;
    }

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        // The full collections are read whatever the filter, so a Campo5 is found for every given
        // line. Distinct removes repeats when several lines share a Campo5.
        var produtosCampos5 = virtualDatabase.TodosProdutosCampos5;

        var resultado = vendasProduto.Join(virtualDatabase.TodosProdutos, vendaProduto => vendaProduto.ProdutoID, produto => produto.ID, (vendaProduto, produto) => new { vendaProduto, produto })
               .Join(produtosCampos5, a => a.produto.Campo5ID, campo5 => campo5.ID, (a, campo5) => campo5)
               .Distinct();

        return resultado;
    }

    public override Entidade Clone()
    {
        var resultado = new ProdutoCampo5
        {
            ID = this.ID,
            Nome = this.Nome,
            Visivel = this.Visivel,
            VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
        };

        return resultado;
    }
    /// <summary>
    /// The vendas list is not used; the result depends only on the lines.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        return Lista(virtualDatabase, vendasProduto);
    }
}
