/*
 * Links sale product lines to the VendaCampo3 record reached through each sale's Campo3ID, in the
 * same way VendaCampo2 does for Campo2ID. Each query joins product line to sale by VendaID, then
 * sale to record by Campo3ID, with apenasFiltrados choosing the filtered or the full Database
 * collections. The async overloads run on Task.Run and create one fresh instance per row.
 * GetVendasProdutos joins caller-supplied lists, and the Lista overloads return the distinct
 * records reached from product lines or sales.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class VendaCampo3 : Entidade
{
    public override eTipo Tipo => eTipo.VendaCampo3;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.VendasCampos3;

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodasVendasCampos3;

    /// <summary>
    /// Both joins are inner joins: a product line without a matching sale, or a sale whose Campo3ID
    /// has no record, produces no row. For example, two product lines on a sale with Campo3ID 5
    /// give two rows, each with a separate VendaCampo3 of ID 5. The query is deferred, so it runs
    /// when the result is enumerated, not inside Task.Run.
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
            IEnumerable<VendaCampo3> campos3Temp = apenasFiltrados ? virtualDatabase.VendasCampos3 : virtualDatabase.TodasVendasCampos3;

            return produtosVendas.Join(
                campos3Temp,
                a => a.vendas.Campo3ID,
                campos3 => campos3.ID,
                (a, campos3) => new EntidadeVendaProduto()
                {
                    Entidade = new VendaCampo3() { ID = campos3.ID, Nome = campos3.Nome },
                    VendaProduto = a.vendasProdutos
                }
            );
        });
    }

    /// <summary>
    /// Applies the same joins as the overload above and keeps a row only when its sale's Emissao
    /// falls within the period.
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

            IEnumerable<VendaCampo3> campos3Temp = apenasFiltrados ? virtualDatabase.VendasCampos3 : virtualDatabase.TodasVendasCampos3;

            var vendasCampos3 = produtosVendas.Join(
                campos3Temp,
                a => a.vendas.Campo3ID,
                campos3 => campos3.ID,
                (a, campos3) => new { a, campos3 }
            );

            // The comparison is inclusive on both sides, so sales issued on inicio or on fim stay.
            // An inicio later than fim leaves an empty result.
            var vendasCampos3Periodo = vendasCampos3.Where(a => a.a.vendas.Emissao >= inicio && a.a.vendas.Emissao <= fim);

            return vendasCampos3Periodo.Select(a => new EntidadeVendaProduto()
            {
                Entidade = new VendaCampo3() { ID = a.campos3.ID, Nome = a.campos3.Nome },
                VendaProduto = a.a.vendasProdutos
            });
        });
    }

    /// <summary>
    /// The join begins at the records, so apenasFiltrados limits only them, while vendas and
    /// vendasProdutos are used as passed in. Rows reference the stored VendaCampo3 objects directly
    /// instead of new copies.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        IEnumerable<VendaCampo3> campo3Temp = apenasFiltrados ? virtualDatabase.VendasCampos3 : virtualDatabase.TodasVendasCampos3;

        return campo3Temp
            .Join(
                vendas,
                vendaCampo3 => vendaCampo3.ID,
                venda => venda.Campo3ID,
                (vendaCampo3, venda) => new { vendaCampo3, venda }
            )
            .Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new EntidadeVendaProduto()
                {
                    Entidade = a.vendaCampo3,
                    VendaProduto = vendaProduto
                }
            );
    }

    /// <summary>
    /// Ignores the filtered sets and always joins through TodasVendas and TodasVendasCampos3. The
    /// same record object comes back for each matching product line, and Distinct keeps it once.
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
                virtualDatabase.TodasVendasCampos3,
                a => a.venda.Campo3ID,
                campo3 => campo3.ID,
                (a, campo3) => campo3
            )
            .Distinct();
    }

    /// <summary>
    /// Returns a new VendaCampo3 with ID, Nome and both visibility flags taken from this one.
    /// </summary>
    public override Entidade Clone() => new VendaCampo3
    {
        ID = ID,
        Nome = Nome,
        Visivel = Visivel,
        VisivelForaDoPeriodo = VisivelForaDoPeriodo
    };

    /// <summary>
    /// Maps each given sale to its record through Campo3ID over all records, then removes repeats.
    /// For example, six sales with Campo3ID 2 return that record a single time.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        return vendas
            .Join(
                virtualDatabase.TodasVendasCampos3,
                venda => venda.Campo3ID,
                campo3 => campo3.ID,
                (venda, campo3) => campo3
            )
            .Distinct();
    }
}
