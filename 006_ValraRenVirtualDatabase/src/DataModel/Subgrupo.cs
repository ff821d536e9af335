using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

/// <summary>
/// Subgrupo referente ao Produto vendido
/// </summary>
public class Subgrupo : Entidade
{
    /// <summary>
    /// Tipo da Entidade
    /// </summary>
    public override eTipo Tipo => eTipo.Subgrupos;

    /// <summary>
    /// Lista de Subgrupos Filtrados
    /// </summary>
    /// <param name="virtualDatabase">Database Virtual</param>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.Subgrupos;

    /// <summary>
    /// Lista de Todos os Subgrups
    /// </summary>
    /// <param name="virtualDatabase">Database Virtual</param>
    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodosSubgrupos;

    /// <summary>
    /// Lista das VendasProduto<EntidadeVendaProduto/> com as Vendas inseridas
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="apenasFiltrados">Se TRUE, apenas os resultados filtrados serão considerados</param>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        // The query is built inside Task.Run, but LINQ runs it lazily. It executes only when the
        // caller enumerates the result, each time it is enumerated, and on the caller's thread.
        return await Task.Run(() =>
        {
            // These are inner joins. A product line whose product is missing from the chosen
            // product list is dropped, and so is one whose product's subgroup is missing from the
            // chosen subgroup list. With apenasFiltrados true, all three lists come from the
            // filtered set, so a filter on any of them narrows the result.
            var lista1 = from vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                         join produtos in (apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos) on vendasProdutos.ProdutoID equals produtos.ID
                         select new { vendasProdutos, produtos };

            return from a in lista1
                   join subgrupos in (apenasFiltrados ? virtualDatabase.Subgrupos : virtualDatabase.TodosSubgrupos) on
                   a.produtos.SubgrupoID equals subgrupos.ID
                   select new EntidadeVendaProduto
                   {
                       // Each row gets a new Subgrupo holding only ID and Nome. Visivel and
                       // VisivelForaDoPeriodo keep their defaults here, and no two rows share an
                       // instance.
                       Entidade = new Subgrupo { ID = subgrupos.ID, Nome = subgrupos.Nome },
                       VendaProduto = a.vendasProdutos
                   };
        });
    }

    /// <summary>
    /// Lista das VendasProduto<EntidadeVendaProduto/> com as Vendas inseridas, dentro do periodo
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="apenasFiltrados">Se TRUE, apenas os resultados filtrados serão considerados</param>
    /// <param name="inicio">Filtro de Data Inicial</param>
    /// <param name="fim">Filtro de Data Final</param>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        // The query is deferred the same way as in the overload without dates.
        return await Task.Run(() =>
        {
            var lista1 = from vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                         join produtos in (apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos) on vendasProdutos.ProdutoID equals produtos.ID
                         select new { vendasProdutos, produtos };

            // Each join wraps the previous row in another anonymous type. That is why the final
            // projection reads a.a.a.vendasProdutos.
            var lista2 = from a in lista1
                         join subgrupos in (apenasFiltrados ? virtualDatabase.Subgrupos : virtualDatabase.TodosSubgrupos) on a.produtos.SubgrupoID equals subgrupos.ID
                         select new { a, subgrupos };

            // The sale join drops a line whose sale is not in the chosen sale list. Both ends of
            // the range are inclusive: inicio 2024-01-01 and fim 2024-01-31 keep sales issued on
            // the 1st and on the 31st. If inicio is later than fim, the result is empty.
            var lista3 = from a in lista2
                         join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on a.a.vendasProdutos.VendaID equals vendas.ID
                         where vendas.Emissao >= inicio && vendas.Emissao <= fim
                         select new { a, vendas };

            return from a in lista3
                   select new EntidadeVendaProduto
                   {
                       // Only ID and Nome are copied, so the visibility flags are not carried into
                       // the result.
                       Entidade = new Subgrupo
                       {
                           ID = a.a.subgrupos.ID,
                           Nome = a.a.subgrupos.Nome,
                       },
                       VendaProduto = a.a.a.vendasProdutos
                   };
        });
    }

    /// <summary>
    /// Lista das VendasProduto<EntidadeVendaProduto/> com as Vendas inseridas. ( Método Otimizado )
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="vendas">Lista de Vendas</param>
    /// <param name="vendasProdutos">Lista de VendasProdutos</param>
    /// <param name="apenasFiltrados">Se TRUE, apenas os resultados filtrados serão considerados</param>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        // Realiza os joins
        var lista1 = from subgrupo in (apenasFiltrados ? virtualDatabase.Subgrupos : virtualDatabase.TodosSubgrupos)
                     join produto in (apenasFiltrados ? virtualDatabase.Produtos : virtualDatabase.TodosProdutos)
                     on subgrupo.ID equals produto.SubgrupoID
                     select new { subgrupo, produto };

        // Only the product lines passed in are considered, not the database lists. apenasFiltrados
        // picks only the subgroup and product lists.
        var lista2 = from a in lista1
                     join vendaProduto in vendasProdutos
                     on a.produto.ID equals vendaProduto.ProdutoID
                     select new { a.subgrupo, vendaProduto };

        // The join with vendas keeps a line only if its sale is in the given list. A sale listed
        // twice with the same ID yields the line twice.
        return from a in lista2
               join venda in vendas
               on a.vendaProduto.VendaID equals venda.ID
               select new EntidadeVendaProduto
               {
                   // Unlike the async overloads, this puts the instance from the database list
                   // itself in Entidade, not a copy. Rows with the same subgroup share one object.
                   Entidade = a.subgrupo,
                   VendaProduto = a.vendaProduto
               };
    }

    /// <summary>
    /// Lista das Entidades presentes no VendaProduto informado
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="vendasProduto">Lista de VendasProduto a verificar</param>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        // This always joins against the full product and subgroup lists, whatever the filter
        // state. A line whose product or subgroup is absent is skipped.
        var lista1 = vendasProduto.Join(virtualDatabase.TodosProdutos,
                                        vp => vp.ProdutoID,
                                        p => p.ID,
                                        (vp, p) => new { vp, p });

        return lista1.Join(virtualDatabase.TodosSubgrupos,
                           a => a.p.SubgrupoID,
                           s => s.ID,
                           (a, s) => s).Distinct();
    }

    /// <summary>
    /// Realiza um clone da Entidade
    /// </summary>
    public override Entidade Clone() => new Subgrupo()
    {
        ID = this.ID,
        Nome = this.Nome,
        Visivel = this.Visivel,
        VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
    };

    /// <summary>
    /// Lista das Entidades presentes no VendaProduto informado
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="vendasProduto">Lista de VendasProduto a verificar</param>
    /// <param name="vendas">Lista de Vendas a verificar</param>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        // This uses only vendasProduto and the full lists. The result does not depend on the
        // vendas argument.
        var lista1 = vendasProduto.Join(virtualDatabase.TodosProdutos,
                                        vp => vp.ProdutoID,
                                        p => p.ID,
                                        (vp, p) => new { vp, p });

        // Duplicates collapse the same way as in the single-list overload.
        return lista1.Join(virtualDatabase.TodosSubgrupos,
                           a => a.p.SubgrupoID,
                           s => s.ID,
                           (a, s) => s).Distinct();
    }
}
