using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    public class Grupo : Entidade
    {
        public override eTipo Tipo => eTipo.Grupo;

        public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.Grupos;
        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodosGrupos;
        /// <summary>
        /// The Task.Run body only builds a deferred LINQ query and returns it. The joins actually
        /// run when the caller enumerates the result.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) => await Task.Run(() =>
        {
            var vendasProdutosAtuais = !apenasFiltrados ? virtualDatabase.TodasVendasProduto : virtualDatabase.VendasProduto;
            var produtosAtuais = !apenasFiltrados ? virtualDatabase.TodosProdutos : virtualDatabase.Produtos;
            // Pairs each sale line with its product. A line whose ProdutoID is missing from the
            // chosen product set disappears here.
            var query = vendasProdutosAtuais.Join(produtosAtuais, vendasProdutos => vendasProdutos.ProdutoID, produtos => produtos.ID, (vendasProdutos, produtos) => new { vendasProdutos, produtos });
            var gruposAtuais = !apenasFiltrados ? virtualDatabase.TodosGrupos : virtualDatabase.Grupos;
            // The result carries a new Grupo holding only ID and Nome, so Visivel and
            // VisivelForaDoPeriodo keep their defaults and are not taken from the stored group.
            return query.Join(gruposAtuais, a => a.produtos.GrupoID, grupos => grupos.ID, (a, grupos) => new EntidadeVendaProduto { Entidade = new Grupo { ID = grupos.ID, Nome = grupos.Nome }, VendaProduto = a.vendasProdutos });
        });
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim) => await Task.Run(() =>
        {
            var vendasProdutosAtuais = !apenasFiltrados ? virtualDatabase.TodasVendasProduto : virtualDatabase.VendasProduto;
            var produtosAtuais = !apenasFiltrados ? virtualDatabase.TodosProdutos : virtualDatabase.Produtos;
            var query = vendasProdutosAtuais.Join(produtosAtuais, vendasProdutos => vendasProdutos.ProdutoID, produtos => produtos.ID, (vendasProdutos, produtos) => new { vendasProdutos, produtos });
            var gruposAtuais = !apenasFiltrados ? virtualDatabase.TodosGrupos : virtualDatabase.Grupos;
            var query2 = query.Join(gruposAtuais, a => a.produtos.GrupoID, grupos => grupos.ID, (a, grupos) => new { a, grupos });
            var vendasAtuais = !apenasFiltrados ? virtualDatabase.TodasVendas : virtualDatabase.Vendas;
            // The date range is inclusive at both ends. With inicio = fim, only sales issued on
            // that single day remain.
            return query2.Join(vendasAtuais, a => a.a.vendasProdutos.VendaID, vendas => vendas.ID, (a, vendas) => new { a, vendas }).Where(a => a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim).Select(a => new EntidadeVendaProduto { Entidade = new Grupo { ID = a.a.grupos.ID, Nome = a.a.grupos.Nome }, VendaProduto = a.a.a.vendasProdutos });
        });
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
        {
            var gruposAtuais = !apenasFiltrados ? virtualDatabase.TodosGrupos : virtualDatabase.Grupos;
            var produtosAtuais = !apenasFiltrados ? virtualDatabase.TodosProdutos : virtualDatabase.Produtos;
            // Unlike the async overloads, this returns the stored group object itself. The final
            // join against vendas acts as a filter, and a sale ID repeated in vendas would yield
            // that line once per repeat.
            return gruposAtuais.Join(produtosAtuais, grupo => grupo.ID, produto => produto.GrupoID, (grupo, produto) => new { grupo, produto }).Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto }).Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new EntidadeVendaProduto() { Entidade = a.a.grupo, VendaProduto = a.vendaProduto });
        }
        /// <summary>
        /// Always uses the unfiltered products and groups. Distinct removes repeats when several
        /// lines share a group, using the default equality of the group type.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto) => vendasProduto.Join(virtualDatabase.TodosProdutos, vp => vp.ProdutoID, p => p.ID, (vp, p) => new { vp, p }).Join(virtualDatabase.TodosGrupos, a => a.p.GrupoID, gr => gr.ID, (a, gr) => gr).Distinct();
        /// <summary>
        /// Copies the four settable properties into a new Grupo; Tipo comes from the type itself.
        /// </summary>
        public override Entidade Clone() => new Grupo { ID = ID, Nome = Nome, Visivel = Visivel, VisivelForaDoPeriodo = VisivelForaDoPeriodo };
        /// <summary>
        /// Builds the same group list as the overload above from the vendasProduto list alone.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas) => vendasProduto.Join(virtualDatabase.TodosProdutos, vp => vp.ProdutoID, p => p.ID, (vp, p) => new { vp, p }).Join(virtualDatabase.TodosGrupos, a => a.p.GrupoID, gr => gr.ID, (a, gr) => gr).Distinct();
    }
}
