using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

/// <summary>
/// Campo3 category of a product; the Entidade overrides route each generic listing or sales query
/// to the Campo3 collections of a Database.
/// </summary>
public class ProdutoCampo3 : Entidade
{
    public override eTipo Tipo => eTipo.ProdutoCampo3;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase)
    {
        return virtualDatabase.ProdutosCampos3;
    }

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
    {
        return virtualDatabase.TodosProdutosCampos3;
    }

    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase,
        bool apenasFiltrados)
    {
        // Task.Run only builds a deferred LINQ query, so the joins actually run when the caller
        // enumerates the returned sequence.
        return await Task.Run(() =>
        {
            var produto = (from vendasProdutos in apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto
                join produtos in apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos on
                vendasProdutos.ProdutoID equals produtos.ID
                select new
                {
                    vendasProdutos, produtos
                });

            var produtoCampo3 = from a in produto
                join campos3 in apenasFiltrados ? virtualDatabase.ProdutosCampos3 : virtualDatabase.TodosProdutosCampos3
                    on a.produtos.Campo3ID equals campos3.ID
                select new EntidadeVendaProduto
                {
                    // A fresh instance carrying only ID and Nome is made per sale item, so Visivel
                    // and VisivelForaDoPeriodo keep their defaults here.
                    Entidade = new ProdutoCampo3
                    {
                        ID = campos3.ID,
                        Nome = campos3.Nome
                    },
                    VendaProduto = a.vendasProdutos
                };

            return produtoCampo3;
        });
    }

    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        return await Task.Run(() =>
        {
            // The sale join is needed only to reach Emissao for the date filter below.
            var vendasProdutos = from a in apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto
                join b in apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas on a.VendaID equals b.ID
                select new { vendasProdutos = a, vendas = b };

            var vendasProdutosProdutos = from a in vendasProdutos
                join c in apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos on a.vendasProdutos
                    .ProdutoID equals c.ID
                select new
                {
                    a,
                    produtos = c
                };

            // The outer where runs after all three joins, so only rows that survived them are
            // tested against the dates.
            return from a in
                from a in vendasProdutosProdutos
                join b in apenasFiltrados ? virtualDatabase.ProdutosCampos3 : virtualDatabase.TodosProdutosCampos3 on a
                    .produtos.Campo3ID equals b.ID
                select new
                {
                    a.a,
                    a.produtos,
                    campos3 = b
                }
            where a.a.vendas.Emissao >= inicio && a.a.vendas.Emissao <= fim
            select new EntidadeVendaProduto
            {
                Entidade = new ProdutoCampo3
                {
                    ID = a.campos3.ID,
                    Nome = a.campos3.Nome
                },
                VendaProduto = a.a.vendasProdutos
            };
        });
    }

    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas,
        List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        // The join starts from Campo3 and products, and the caller's lists then narrow it; a sale
        // item whose VendaID is not in vendas is dropped by the last join.
        var produtosCampos3Produtos = from produtoCampo3 in
            apenasFiltrados ? virtualDatabase.ProdutosCampos3 : virtualDatabase.TodosProdutosCampos3
            join produto in apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos on produtoCampo3.ID equals produto.Campo3ID
            select new { produtoCampo3, produto };

        var vendasProdutosProdutosCampos3 = from a in produtosCampos3Produtos
            join vendaProduto in vendasProdutos on a.produto.ID equals vendaProduto.ProdutoID
            select new { a, vendaProduto };

        var campos3Vendas = from a in vendasProdutosProdutosCampos3
            join venda in vendas on a.vendaProduto.VendaID equals venda.ID
            select new EntidadeVendaProduto
            {
                // The Campo3 instance from the Database is returned as is, not a copy, unlike the
                // async overloads.
                Entidade = a.a.produtoCampo3,
                VendaProduto = a.vendaProduto
            };

        return campos3Vendas;
    }
    
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        var produtosCampos3 = from vendaProduto in vendasProduto
            join produto in virtualDatabase.TodosProdutos on vendaProduto.ProdutoID equals produto.ID
            join campo3 in virtualDatabase.TodosProdutosCampos3 on produto.Campo3ID equals campo3.ID
            select campo3;

        // Several sale items or products can lead to the same Campo3 object, e.g. three items of
        // two products both in Campo3 7 give three rows, which Distinct collapses to one.
        return produtosCampos3.Distinct();
    }

    public override Entidade Clone()
    {
        // Copies the four shared properties into a new instance, so changing the clone's
        // visibility leaves the original untouched.
        return new ProdutoCampo3
        {
            ID = ID,
            Nome = Nome,
            Visivel = Visivel,
            VisivelForaDoPeriodo = VisivelForaDoPeriodo
        };
    }
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto,
        List<Venda> vendas)
    {
        // The vendas list is not used; the result depends only on the sale items.
        return Lista(virtualDatabase, vendasProduto);
    }
}
