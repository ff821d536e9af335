/*
 * Supplies the branch view of the virtual database: it lists branches, clones one, and pairs each
 * sold product line with the branch of its sale. The pairing methods join product lines to sales
 * by sale ID, then sales to branches by branch ID, and one flag picks the filtered or the full
 * collections. The list overloads go the other way, from sales back to the distinct branches they
 * involve.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class Filial : Entidade
{
    public override eTipo Tipo => eTipo.Filial;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase)
    {
        return virtualDatabase.Filiais;
    }

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
    {
        return virtualDatabase.TodasFiliais;
    }

    /// <summary>
    /// Inner joins drop any product line whose sale is absent from the chosen sales, and any sale
    /// whose branch is absent from the chosen branches; with apenasFiltrados set, all three sources
    /// are the filtered ones. The query built inside Task.Run is deferred, so the joins actually
    /// run when the caller enumerates the result.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        return await Task.Run(() =>
        {
            var vendasProdutosDados = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var vendasDados = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;

            var vendas = vendasProdutosDados
                .Join(vendasDados, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID,
                    (vendasProdutos, vendas) => new { vendasProdutos, vendas });

            var filiaisDados = apenasFiltrados ? virtualDatabase.Filiais : virtualDatabase.TodasFiliais;
            // Each result gets a fresh Filial holding only ID and Nome, so the visibility flags of
            // the stored branch are not carried into it.
            return vendas.Join(filiaisDados, a => a.vendas.FilialID, filiais => filiais.ID,
                (a, filiais) => new EntidadeVendaProduto
                {
                    Entidade = new Filial
                    {
                        ID = filiais.ID,
                        Nome = filiais.Nome
                    },
                    VendaProduto = a.vendasProdutos
                });
        });
    }

    /// <summary>
    /// Same joins as the overload without dates, plus a range test on the sale's Emissao applied
    /// after the branch join.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>?> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        return await Task.Run(() =>
        {
            var vendasProdutosDados = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var vendasDados = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;

            var vendas = vendasProdutosDados
                .Join(vendasDados, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID,
                    (vendasProdutos, vendas) => new { vendasProdutos, vendas });

            var filiaisDados = apenasFiltrados ? virtualDatabase.Filiais : virtualDatabase.TodasFiliais;
            return vendas.Join(filiaisDados, a => a.vendas.FilialID, filiais => filiais.ID,
                    (a, filiais) => new { a, filiais })
                .Where(a => a.a.vendas.Emissao >= inicio && a.a.vendas.Emissao <= fim)
                .Select(a => new EntidadeVendaProduto
                {
                    Entidade = new Filial
                    {
                        ID = a.filiais.ID,
                        Nome = a.filiais.Nome
                    },
                    VendaProduto = a.a.vendasProdutos
                });

        });
    }

    /// <summary>
    /// Works from sale and product-line lists the caller already holds, so only the branch set
    /// depends on apenasFiltrados. Unlike the async overloads, Entidade here is the stored branch
    /// object itself, not a trimmed copy.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas,
        List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        var filiaisDados = apenasFiltrados ? virtualDatabase.Filiais : virtualDatabase.TodasFiliais;
        return filiaisDados.Join(vendas, filial => filial.ID, venda => venda.FilialID, (filial, venda) => new { filial, venda })
            .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new EntidadeVendaProduto
            {
                VendaProduto = vendaProduto,
                Entidade = a.filial
            });
    }

    /// <summary>
    /// Copies the four shown properties into a new Filial, including both visibility flags that the
    /// pairing copies leave out.
    /// </summary>
    public override Entidade Clone()
    {
        return new Filial
        {
            ID = ID,
            Nome = Nome,
            Visivel = Visivel,
            VisivelForaDoPeriodo = VisivelForaDoPeriodo
        };
    }

    /// <summary>
    /// Always uses the full sales and branch collections, whatever filter is active, so a product
    /// line still reaches its branch even when that branch is filtered out. Distinct collapses a
    /// branch reached through several product lines, using the element type's default equality.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {

        return vendasProduto
            .Join(virtualDatabase.TodasVendas, vp => vp.VendaID, v => v.ID, (vp, v) => new { vp, v })
            .Join(virtualDatabase.TodasFiliais, a => a.v.FilialID, c => c.ID, (a, c) => c )
            .Distinct();
    }

    /// <summary>
    /// Derives branches straight from the given sales; a sale whose FilialID matches no entry in
    /// TodasFiliais contributes nothing.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        return vendas
            .Join(virtualDatabase.TodasFiliais, v => v.FilialID, c => c.ID, (v, c) => c )
            .Distinct();
    }
}
