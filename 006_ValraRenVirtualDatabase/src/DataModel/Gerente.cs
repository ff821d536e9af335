/*
 * Supplies the manager view of the virtual database: it lists managers, clones one, and pairs each
 * sold product line with the manager of its sale. The pairing methods join product lines to sales
 * by sale ID, then sales to managers by GerenteID, and one flag picks the filtered or the full
 * collections. The list overloads go from sales back to the distinct managers involved.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class Gerente : Entidade
{
    public override eTipo Tipo => eTipo.Gerente;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase)
    {
        return virtualDatabase.Gerentes;
    }

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
    {
        return virtualDatabase.TodosGerentes;
    }

    /// <summary>
    /// Both joins are inner, so a product line is dropped when its sale or that sale's manager is
    /// absent from the chosen sets. The query is built inside Task.Run but is deferred, so the
    /// joins run when the caller enumerates it.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        return await Task.Run(() =>
        {
            var vendasProdutosDados = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var vendasDados = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;
            var gerentesDados = apenasFiltrados ? virtualDatabase.Gerentes : virtualDatabase.TodosGerentes;

            return vendasProdutosDados
                .Join(vendasDados, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID,
                    (vendasProdutos, vendas) => new { vendasProdutos, vendas })
                .Join(gerentesDados, a => a.vendas.GerenteID, gerentes => gerentes.ID,
                    (a, gerentes) => new EntidadeVendaProduto
                    {
                        Entidade = new Gerente
                        {
                            ID = gerentes.ID,
                            Nome = gerentes.Nome
                        },
                        VendaProduto = a.vendasProdutos
                    });
        });
    }

    /// <summary>
    /// Same joins as the overload without dates, with a range test on the sale's Emissao applied
    /// after the manager join.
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

            var gerentesDados = apenasFiltrados ? virtualDatabase.Gerentes : virtualDatabase.TodosGerentes;
            return vendas.Join(gerentesDados, a => a.vendas.GerenteID, gerentes => gerentes.ID,
                    (a, gerentes) => new { a, gerentes })
                .Where(a => a.a.vendas.Emissao >= inicio && a.a.vendas.Emissao <= fim)
                .Select(a => new EntidadeVendaProduto
                {
                    Entidade = new Gerente
                    {
                        ID = a.gerentes.ID,
                        Nome = a.gerentes.Nome
                    },
                    VendaProduto = a.a.vendasProdutos
                });

        });
    }

    /// <summary>
    /// Starts from the managers and joins the caller's own sale and product-line lists, so only the
    /// manager set depends on apenasFiltrados. Entidade is the stored manager object itself, not a
    /// copy as in the async overloads.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas,
        List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        var gerentesDados = apenasFiltrados ? virtualDatabase.Gerentes : virtualDatabase.TodosGerentes;
        return gerentesDados.Join(vendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
            .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new EntidadeVendaProduto
            {
                VendaProduto = vendaProduto,
                Entidade = a.gerente
            });
    }

    /// <summary>
    /// Ignores any filter by using the full sales and manager collections, so a product line still
    /// resolves to its manager when that manager is filtered out. Distinct collapses a manager
    /// reached through several product lines, by the element type's default equality.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        return vendasProduto
            .Join(virtualDatabase.TodasVendas, vp => vp.VendaID, v => v.ID, (vp, v) => new { vp, v })
            .Join(virtualDatabase.TodosGerentes, a => a.v.GerenteID, ge => ge.ID, (a, ge) => ge )
            .Distinct();
    }

    /// <summary>
    /// Copies the four shown properties into a new Gerente, keeping both visibility flags.
    /// </summary>
    public override Entidade Clone()
    {
        return new Gerente
        {
            ID = ID,
            Nome = Nome,
            Visivel = Visivel,
            VisivelForaDoPeriodo = VisivelForaDoPeriodo
        };
    }

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        return vendas
            .Join(virtualDatabase.TodosGerentes, v => v.GerenteID, ge => ge.ID, (v, ge) => ge )
            .Distinct();
    }
}
