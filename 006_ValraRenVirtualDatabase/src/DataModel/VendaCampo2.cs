/*
 * Links sale product lines to the Campo3-style record here called VendaCampo2, reached through
 * each sale's Campo2ID. Every query chains two inner joins: product line to sale by VendaID, then
 * sale to VendaCampo2 by Campo2ID. The apenasFiltrados flag picks between the filtered and the
 * full collections of Database. The async overloads build their rows inside Task.Run and make a
 * new instance per row, while GetVendasProdutos works on caller-supplied lists. The Lista
 * overloads return the distinct records reached from given product lines or sales.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class VendaCampo2 : Entidade
{
    public override eTipo Tipo => eTipo.VendaCampo2;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.VendasCampos2;

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodasVendasCampos2;

    /// <summary>
    /// Inner joins drop product lines whose sale is not in the chosen sale set, and sales whose
    /// Campo2ID matches no record. For example, a sale with three product lines and Campo2ID 7
    /// yields three rows, each holding its own new VendaCampo2 with ID 7. Join is deferred, so
    /// Task.Run only builds the query, and the joins run when the caller enumerates the result.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        return await Task.Run(() =>
        {
            IEnumerable<VendaProduto> vendasProdutosTemp = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            IEnumerable<Venda> vendasTemp = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;

            var produtosVendas = vendasProdutosTemp.Join(
                vendasTemp,
                vendasProdutos => vendasProdutos.VendaID,
                vendas => vendas.ID,
                (vendasProdutos, vendas) => new
                {
                    vendas,
                    vendasProdutos
                }
            );

            IEnumerable<VendaCampo2> campos2Temp = apenasFiltrados ? virtualDatabase.VendasCampos2 : virtualDatabase.TodasVendasCampos2;

            return produtosVendas.Join(
                campos2Temp,
                a => a.vendas.Campo2ID,
                campos2 => campos2.ID,
                (a, campos2) => new EntidadeVendaProduto()
                {
                    Entidade = new VendaCampo2() { ID = campos2.ID, Nome = campos2.Nome },
                    VendaProduto = a.vendasProdutos
                }
            );
        });
    }

    /// <summary>
    /// Runs the same two joins as the overload above, then narrows the rows to the period of the
    /// sale's Emissao.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        return await Task.Run(() =>
        {
            IEnumerable<VendaProduto> vendasProdutosTemp = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            IEnumerable<Venda> vendasTemp = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;

            var produtosVendas = vendasProdutosTemp.Join(
                vendasTemp,
                vendasProdutos => vendasProdutos.VendaID,
                vendas => vendas.ID,
                (vendasProdutos, vendas) => new
                {
                    vendas,
                    vendasProdutos
                }
            );

            IEnumerable<VendaCampo2> campos2Temp = apenasFiltrados ? virtualDatabase.VendasCampos2 : virtualDatabase.TodasVendasCampos2;

            var vendasCampos2 = produtosVendas.Join(
                campos2Temp,
                a => a.vendas.Campo2ID,
                campos2 => campos2.ID,
                (a, campos2) => new { a, campos2 }
            );

            // Both ends of the range are inclusive, so a sale issued on fim is kept and one issued
            // the next day is dropped. When inicio is later than fim, no row passes.
            var vendasCampos2Periodo = vendasCampos2.Where(a => a.a.vendas.Emissao >= inicio && a.a.vendas.Emissao <= fim);

            return vendasCampos2Periodo.Select(a => new EntidadeVendaProduto()
            {
                Entidade = new VendaCampo2() { ID = a.campos2.ID, Nome = a.campos2.Nome },
                VendaProduto = a.a.vendasProdutos
            });
        });
    }

    /// <summary>
    /// Starts from the records and joins the caller's vendas and vendasProdutos lists, so
    /// apenasFiltrados narrows only the records. Entidade here is the stored record itself, not a
    /// copy with only ID and Nome as in the async overloads.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        IEnumerable<VendaCampo2> campo2Temp = apenasFiltrados ? virtualDatabase.VendasCampos2 : virtualDatabase.TodasVendasCampos2;

        return campo2Temp
            .Join(
                vendas,
                vendaCampo2 => vendaCampo2.ID,
                venda => venda.Campo2ID,
                (vendaCampo2, venda) => new { vendaCampo2, venda }
            )
            .Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new EntidadeVendaProduto()
                {
                    Entidade = a.vendaCampo2,
                    VendaProduto = vendaProduto
                }
            );
    }

    /// <summary>
    /// Always uses TodasVendas and TodasVendasCampos2, whatever the filters, so a record is
    /// returned if any given product line reaches it. Join hands back the same record object for
    /// every match, so Distinct collapses the repeats.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        return vendasProduto
            .Join(
                virtualDatabase.TodasVendas,
                vendaProduto => vendaProduto.VendaID,
                venda => venda.ID,
                (vendaProduto, venda) => new { vendaProduto, venda }
            )
            .Join(
                virtualDatabase.TodasVendasCampos2,
                a => a.venda.Campo2ID,
                campo2 => campo2.ID,
                (a, campo2) => campo2
            )
            .Distinct();
    }

    /// <summary>
    /// Builds a new instance carrying all four properties, unlike the row instances above, which
    /// carry only ID and Nome.
    /// </summary>
    public override Entidade Clone() => new VendaCampo2
    {
        ID = ID,
        Nome = Nome,
        Visivel = Visivel,
        VisivelForaDoPeriodo = VisivelForaDoPeriodo
    };

    /// <summary>
    /// Joins the given sales straight to all records by Campo2ID and removes repeats. For example,
    /// ten sales sharing Campo2ID 4 give that record once.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        return vendas
            .Join(
                virtualDatabase.TodasVendasCampos2,
                venda => venda.Campo2ID,
                campo2 => campo2.ID,
                (venda, campo2) => campo2
            )
            .Distinct();
    }
}
