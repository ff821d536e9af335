using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class Marca : Entidade
{
    public override eTipo Tipo => eTipo.Marca;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase) { return virtualDatabase.Marcas; }
    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) { return virtualDatabase.TodasMarcas; }

    /// <summary>
    /// Worked case: a line with ProdutoID 7, product 7 with MarcaID 3, and brand 3, all present,
    /// give one pair of brand 3 with that line. The returned sequence is lazy, so the joins run
    /// when the caller enumerates it, not inside Task.Run.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        return await Task.Run(() =>
        {
            var vendasProdutos = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var produtos = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
            var produtosOfProdutos = vendasProdutos.Join(produtos,
                vendasProdutos => vendasProdutos.ProdutoID,
                produtos => produtos.ID,
                (vendasProdutos, produtos) => new { vendasProdutos, produtos });
            var marcas = apenasFiltrados ? virtualDatabase.Marcas : virtualDatabase.TodasMarcas;
            var produtosOfMarcas = produtosOfProdutos.Join(marcas,
                a => a.produtos.MarcaID,
                marcas => marcas.ID,
                (a, marcas) => new
                {
                    a.vendasProdutos,
                    produtos = a.produtos,
                    marcas
                });
            return produtosOfMarcas.Select(a => new EntidadeVendaProduto()
            {
                Entidade = new Marca() { ID = a.marcas.ID, Nome = a.marcas.Nome },
                VendaProduto = a.vendasProdutos
            });
        });
    }
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        return await Task.Run(() =>
        {
            var vendasProdutos = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var produtos = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
            var produtosOfProdutos = vendasProdutos.Join(produtos,
                vendasProdutos => vendasProdutos.ProdutoID,
                produtos => produtos.ID,
                (vendasProdutos, produtos) => new { vendasProdutos, produtos });
            var marcas = apenasFiltrados ? virtualDatabase.Marcas : virtualDatabase.TodasMarcas;
            var produtosOfMarcas = produtosOfProdutos.Join(marcas,
                a => a.produtos.MarcaID,
                marcas => marcas.ID,
                (a, marcas) => new
                {
                    a.vendasProdutos,
                    produtos = a.produtos,
                    marcas
                });
            // Sales are joined only to read Emissao. The range includes both ends, so a sale
            // emitted exactly on inicio or on fim is kept.
            var vendas = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;
            var result = produtosOfMarcas.Join(vendas,
                a => a.vendasProdutos.VendaID,
                vendas => vendas.ID,
                (a, vendas) => new
                {
                    a.marcas,
                    a.vendasProdutos,
                    a.produtos,
                    vendas
                }).Where(a => a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim);
            return result.Select(a => new EntidadeVendaProduto()
            {
                Entidade = new Marca() { ID = a.marcas.ID, Nome = a.marcas.Nome },
                VendaProduto = a.vendasProdutos
            });
        });
    }

    /// <summary>
    /// Unlike the async versions, here the caller supplies the sale lines and sales, while brands
    /// and products still come from the database according to apenasFiltrados.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        var marcas = apenasFiltrados ? virtualDatabase.Marcas : virtualDatabase.TodasMarcas;
        var produtos = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
        var marcasOfProdutos = marcas.Join(produtos,
            marca => marca.ID,
            produto => produto.MarcaID,
            (marca, produto) => new { marca, produto });
        var produtosOfVendasProdutos = marcasOfProdutos.Join(vendasProdutos,
            a => a.produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => new { a.marca, produto = a.produto, vendaProduto });
        // Joining on vendas acts as a filter: only lines whose VendaID appears in the given list
        // survive, and a sale ID listed twice yields the line twice.
        var vendasOfVendasProdutos = produtosOfVendasProdutos.Join(vendas,
            a => a.vendaProduto.VendaID,
            venda => venda.ID,
            (a, venda) => new EntidadeVendaProduto()
            {
                Entidade = a.marca,
                VendaProduto = a.vendaProduto
            });
        return vendasOfVendasProdutos;
    }

    /// <summary>
    /// Always goes through the full product and brand sets. Distinct then merges a brand reached by
    /// many lines into one entry, using whatever equality Entidade defines.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        return vendasProduto.Join(virtualDatabase.TodosProdutos,
            vp => vp.ProdutoID,
            p => p.ID,
            (vp, p) => new { vp, p })
            .Join(virtualDatabase.TodasMarcas,
            a => a.p.MarcaID,
            m => m.ID,
            (a, m) => m).Distinct();
    }

    /// <summary>
    /// Copies ID, Nome and both visibility flags into a new Marca; any field not listed here stays
    /// at its default in the clone.
    /// </summary>
    public override Entidade Clone()
    {
        return new Marca()
        {
            ID = this.ID,
            Nome = this.Nome,
            Visivel = this.Visivel,
            VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
        };
    }

    /// <summary>
    /// Resolves the same way as the overload above: product, then brand, through the full sets,
    /// with repeats removed.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        return vendasProduto.Join(virtualDatabase.TodosProdutos,
                    vp => vp.ProdutoID,
                    p => p.ID,
                    (vp, p) => new { vp, p })
            .Join(virtualDatabase.TodasMarcas,
            a => a.p.MarcaID,
            m => m.ID,
            (a, m) => m).Distinct();
    }
}
