/*
 * Holds a product's foreign keys (group, line, brand, subgroup and five Campo IDs) and pairs
 * products with their sale lines for the virtual database. Queries match sale lines to products by
 * ProdutoID, and optionally to sales by VendaID for date filtering. The apenasFiltrados flag
 * chooses the filtered or the full set for each collection. Every match is an inner join, so a
 * line without a product in the chosen set is dropped.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ValraRen.VirtualDatabase.DataModel;

public class Produto : Entidade
{
    public int GrupoID { get; set; }
    public int LinhaID { get; set; }
    /// <summary>
    /// MarcaID is the key that Marca follows to find a product's brand.
    /// </summary>
    public int MarcaID { get; set; }
    public int SubgrupoID { get; set; }

    public int Campo1ID { get; set; }
    public int Campo2ID { get; set; }
    public int Campo3ID { get; set; }
    public int Campo4ID { get; set; }
    public int Campo5ID { get; set; }

    public override eTipo Tipo => eTipo.Produto;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase) { return virtualDatabase.Produtos; }
    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) { return virtualDatabase.TodosProdutos; }

    /// <summary>
    /// Each pair gets a new Produto holding only ID and Nome, so its foreign keys and visibility
    /// flags are left at their defaults in the results. The sequence is lazy and runs when
    /// enumerated, not on the Task.Run thread.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        return await Task.Run(() =>
        {
            var vendasProdutos = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var produtos = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
            return vendasProdutos.Join(produtos,
            vendasProdutos => vendasProdutos.ProdutoID,
            produtos => produtos.ID,
            (vendasProdutos, produtos) =>
            new EntidadeVendaProduto()
            {
                Entidade = new Produto() { ID = produtos.ID, Nome = produtos.Nome },
                VendaProduto = vendasProdutos
            });
        });
    }
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        return await Task.Run(() =>
        {
            var vendasProdutos = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var produtos = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
            var produtosOfVendasProdutos = vendasProdutos.Join(produtos,
                vendasProdutos => vendasProdutos.ProdutoID,
                produtos => produtos.ID,
                (vendasProdutos, produtos) => new { vendasProdutos, produtos });
            var vendas = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;
            var produtosOfVendas = produtosOfVendasProdutos.Join(vendas,
                a => a.vendasProdutos.VendaID,
                vendas => vendas.ID,
                (a, vendas) => new { a.vendasProdutos, a.produtos, vendas })
                .Where(a => a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim);
            return produtosOfVendas.Select(a => new EntidadeVendaProduto()
            {
                Entidade = new Produto() { ID = a.produtos.ID, Nome = a.produtos.Nome },
                VendaProduto = a.vendasProdutos
            });
        });
    }

    /// <summary>
    /// Sales are joined only as a filter on VendaID. The stored product itself becomes Entidade,
    /// keeping all its keys, and a sale ID repeated in vendas repeats the line.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        var produtos = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
        return produtos
            .Join(vendasProdutos,
            produto => produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (produto, vendaProduto) => new { produto, vendaProduto })
            .Join(vendas,
            a => a.vendaProduto.VendaID,
            venda => venda.ID,
            (a, venda) =>
            new EntidadeVendaProduto()
            {
                Entidade = a.produto,
                VendaProduto = a.vendaProduto
            });
    }

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        // Uses the full product set whatever the filter. Distinct keeps each product once even
        // when many lines point to it, using Entidade's equality.
        return vendasProduto.Join(virtualDatabase.TodosProdutos, vp => vp.ProdutoID, p => p.ID, (vp, p) => p).Distinct();
    }

    /// <summary>
    /// Copies every listed property, including all nine foreign keys, into a new Produto; anything
    /// not listed stays at its default.
    /// </summary>
    public override Entidade Clone()
    {
        return new Produto()
        {
            ID = this.ID,
            Nome = this.Nome,
            Visivel = this.Visivel,
            VisivelForaDoPeriodo = this.VisivelForaDoPeriodo,
            GrupoID = this.GrupoID,
            LinhaID = this.LinhaID,
            MarcaID = this.MarcaID,
            SubgrupoID = this.SubgrupoID,
            Campo1ID = this.Campo1ID,
            Campo2ID = this.Campo2ID,
            Campo3ID = this.Campo3ID,
            Campo4ID = this.Campo4ID,
            Campo5ID = this.Campo5ID
        };
    }

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        // Resolves the same way as the overload above, through the full product set with repeats
        // removed.
        return vendasProduto.Join(virtualDatabase.TodosProdutos, vp => vp.ProdutoID, p => p.ID, (vp, p) => p).Distinct();
    }
}
