/*
 * Exposes the values of the Campo1 sale field as entities, reached from a sale through
 * Venda.Campo1ID. Each query chains two inner joins: items to sales on VendaID, then sales to
 * Campo1 entities on Campo1ID. Items whose sale or Campo1 value is missing from the chosen lists
 * are dropped.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;
public class VendaCampo1 : Entidade
{
    public override eTipo Tipo => eTipo.Campo1;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.VendasCampos1;
    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodasVendasCampos1;

    /// <summary>
    /// Pairs each item with a new VendaCampo1 holding only ID and Nome. When Campo1 is not mapped
    /// in Venda.CamposPosicao, every sale reports Campo1ID 1, so all items attach to the entity
    /// with ID 1 if it exists.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) =>
        await Task.Run(() =>
            (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto).Join(
                apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas, vp => vp.VendaID, v => v.ID, (vendasProdutos, vendas) => new { vendasProdutos, vendas })
           .Join(apenasFiltrados ? virtualDatabase.VendasCampos1 : virtualDatabase.TodasVendasCampos1, a => a.vendas.Campo1ID, campos1 => campos1.ID,
               (a, campos1) => new EntidadeVendaProduto { Entidade = new VendaCampo1 { ID = campos1.ID, Nome = campos1.Nome }, VendaProduto = a.vendasProdutos }));

    /// <summary>
    /// The date filter tests the sale's Emissao with both ends inclusive and is applied after both
    /// joins.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim) =>
        await Task.Run(() =>
            (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto).Join(
                apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas, vp => vp.VendaID, v => v.ID, (vendasProdutos, vendas) => new { vendasProdutos, vendas })
           .Join(apenasFiltrados ? virtualDatabase.VendasCampos1 : virtualDatabase.TodasVendasCampos1, a => a.vendas.Campo1ID, campos1 => campos1.ID, (a, campos1) => new { a, campos1 })
           .Where(a => a.a.vendas.Emissao >= inicio && a.a.vendas.Emissao <= fim)
           .Select(a => new EntidadeVendaProduto { Entidade = new VendaCampo1 { ID = a.campos1.ID, Nome = a.campos1.Nome }, VendaProduto = a.a.vendasProdutos }));

    /// <summary>
    /// Starts from the Campo1 entities, so apenasFiltrados only narrows those; sales and items come
    /// from the arguments, and each pair holds the original entity object.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados) =>
        (apenasFiltrados ? virtualDatabase.VendasCampos1 : virtualDatabase.TodasVendasCampos1).Join(vendas, vendaCampo1 => vendaCampo1.ID, venda => venda.Campo1ID, (vendaCampo1, venda) => new { vendaCampo1, venda })
            .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new EntidadeVendaProduto { Entidade = a.vendaCampo1, VendaProduto = vendaProduto });

    /// <summary>
    /// Uses the unfiltered sales and Campo1 lists; Distinct collapses the repeats made when several
    /// items share one value.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto) =>
            vendasProduto.Join(
                virtualDatabase.TodasVendas, vp => vp.VendaID, v => v.ID, (vp, v) => new { vp, v })
            .Join(virtualDatabase.TodasVendasCampos1, a => a.v.Campo1ID, campo1 => campo1.ID, (a, campo1) => campo1)
            .Distinct();

    /// <summary>
    /// Copies only the base fields, since this type adds no state.
    /// </summary>
    public override Entidade Clone() =>
        new VendaCampo1
        {
            ID = ID,
            Nome = Nome,
            Visivel = Visivel,
            VisivelForaDoPeriodo = VisivelForaDoPeriodo,
        };

    /// <summary>
    /// Yields each Campo1 value used by the given sales once; the item list is not used.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas) =>
            vendas.Join(virtualDatabase.TodasVendasCampos1, venda => venda.Campo1ID, campo1 => campo1.ID, (venda, campo1) => campo1)
            .Distinct();
}
