using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class ProdutoCampo1 : Entidade
{
    public override eTipo Tipo => eTipo.ProdutoCampo1;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase)
        => virtualDatabase.ProdutosCampos1;

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
        => virtualDatabase.TodosProdutosCampos1;

    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        // The query is deferred, so Task.Run only builds it; the joins actually run when the
        // caller enumerates the result, reading the collections as they are at that moment.
        return await Task.Run(() =>
        {
            var vp1 = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var p1 = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
            var vp = vp1.Join(p1, vendasProdutos => vendasProdutos.ProdutoID, produtos => produtos.ID, (vendasProdutos, produtos) => new { vendasProdutos, produtos });
            var p = apenasFiltrados ? virtualDatabase.ProdutosCampos1 : virtualDatabase.TodosProdutosCampos1;
            return vp.Join(p, a => a.produtos.Campo1ID, campos1 => campos1.ID, (a, campos1) => new EntidadeVendaProduto
            {
                Entidade = new ProdutoCampo1
                {
                    ID = campos1.ID,
                    Nome = campos1.Nome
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
            var p = apenasFiltrados ? virtualDatabase.ProdutosCampos1 : virtualDatabase.TodosProdutosCampos1;
            return vvp.Join(p, a => a.produtos.Campo1ID, campos1 => campos1.ID, (a, campos1) => new { vendasProdutos = a.vendasProdutos, produtos = a.produtos, vendas = a.vendas, campos1 = campos1 })
            .Where(a => a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim)
            .Select(a => new EntidadeVendaProduto
            {
                Entidade = new ProdutoCampo1
                {
                    ID = a.campos1.ID,
                    Nome = a.campos1.Nome
                },
                VendaProduto = a.vendasProdutos
            });
        });
    }

    /// <summary>
    /// Unlike the async overloads, apenasFiltrados picks only the Campo1 and product collections
    /// here, because the sales and sale items come from the caller; Entidade is the stored Campo1
    /// object itself, not a copy.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        var p = apenasFiltrados ? virtualDatabase.ProdutosCampos1 : virtualDatabase.TodosProdutosCampos1;
        var p1 = apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos;
        var vp = p.Join(p1, produtoCampo1 => produtoCampo1.ID, produto => produto.Campo1ID,
            (produtoCampo1, produto) => new { produtoCampo1 = produtoCampo1, produto = produto });
        var vv = vp.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { produtoCampo1 = a.produtoCampo1, produto = a.produto, vendaProduto = vendaProduto });
        // The join on vendas works as a filter: an item with VendaID 5 is dropped when no sale in
        // the list has ID 5, and it is repeated if several sales share that ID.
        return vv.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new EntidadeVendaProduto { Entidade = a.produtoCampo1, VendaProduto = a.vendaProduto });

    }

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        => vendasProduto.Join(virtualDatabase.TodosProdutos, vendaProduto => vendaProduto.ProdutoID, produto => produto.ID, (vendaProduto, produto) => new { vendaProduto = vendaProduto, produto = produto })
        .Join(virtualDatabase.TodosProdutosCampos1, a => a.produto.Campo1ID, campo1 => campo1.ID, (a, campo1) => campo1)
        .Distinct();

    /// <summary>
    /// Copies the four properties shown into a new object, so later changes to the clone's flags
    /// leave this instance untouched.
    /// </summary>
    public override Entidade Clone()
        => new ProdutoCampo1
        {
            ID = ID,
            Nome = Nome,
            Visivel = Visivel,
            VisivelForaDoPeriodo = VisivelForaDoPeriodo
        };

    /// <summary>
    /// The vendas list is ignored, so the result depends only on the sale items.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
        => Lista(virtualDatabase, vendasProduto);
}
