/*
 * Groups product-sale records by the line of their product, and lists the lines that occur in a
 * set of sales. Each query chains inner joins: sale line to product through ProdutoID, product to
 * line through LinhaID, and, for the date or sale-list variants, sale line to sale through
 * VendaID. apenasFiltrados chooses between the full collections (false) and the filtered ones
 * (true). Any record without a match at some join step is left out of the result.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    public class Linha : Entidade
    {
        public override eTipo Tipo => eTipo.Linha;

        public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.Linhas;
        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodasLinhas;
        /// <summary>
        /// Task.Run only composes a deferred query here. Enumerating the returned sequence is what
        /// runs the joins, and that happens in the caller.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) => await Task.Run(() =>
        {
            var vendasProdutosAtuais = !apenasFiltrados ? virtualDatabase.TodasVendasProduto : virtualDatabase.VendasProduto;
            var produtosAtuais = !apenasFiltrados ? virtualDatabase.TodosProdutos : virtualDatabase.Produtos;
            // Each sale line is paired with its product. Lines pointing to a product outside the
            // chosen set are lost at this step.
            var query = vendasProdutosAtuais.Join(produtosAtuais, vendasProdutos => vendasProdutos.ProdutoID, produtos => produtos.ID, (vendasProdutos, produtos) => new { vendasProdutos, produtos });
            var linhasAtuais = !apenasFiltrados ? virtualDatabase.TodasLinhas : virtualDatabase.Linhas;
            // A new Linha is built with ID and Nome only, so visibility flags on the result are
            // defaults rather than the stored line's values.
            return query.Join(linhasAtuais, a => a.produtos.LinhaID, linhas => linhas.ID, (a, linhas) => new EntidadeVendaProduto { Entidade = new Linha { ID = linhas.ID, Nome = linhas.Nome }, VendaProduto = a.vendasProdutos });
        });
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim) => await Task.Run(() =>
        {
            var vendasProdutosAtuais = !apenasFiltrados ? virtualDatabase.TodasVendasProduto : virtualDatabase.VendasProduto;
            var produtosAtuais = !apenasFiltrados ? virtualDatabase.TodosProdutos : virtualDatabase.Produtos;
            var query = vendasProdutosAtuais.Join(produtosAtuais, vendasProdutos => vendasProdutos.ProdutoID, produtos => produtos.ID, (vendasProdutos, produtos) => new { vendasProdutos, produtos });
            var linhasAtuais = !apenasFiltrados ? virtualDatabase.TodasLinhas : virtualDatabase.Linhas;
            var query2 = query.Join(linhasAtuais, a => a.produtos.LinhaID, linhas => linhas.ID, (a, linhas) => new { a, linhas });
            var vendasAtuais = !apenasFiltrados ? virtualDatabase.TodasVendas : virtualDatabase.Vendas;
            // Keeps sales whose Emissao lies between inicio and fim inclusive. For example, a sale
            // issued on fim is kept, and one issued the day after is dropped.
            return query2.Join(vendasAtuais, a => a.a.vendasProdutos.VendaID, vendas => vendas.ID, (a, vendas) => new { a, vendas }).Where(a => a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim).Select(a => new EntidadeVendaProduto { Entidade = new Linha { ID = a.a.linhas.ID, Nome = a.a.linhas.Nome }, VendaProduto = a.a.a.vendasProdutos });
        });
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
        {
            var linhasAtuais = !apenasFiltrados ? virtualDatabase.TodasLinhas : virtualDatabase.Linhas;
            var produtosAtuais = !apenasFiltrados ? virtualDatabase.TodosProdutos : virtualDatabase.Produtos;
            // Starts from lines and returns the stored Linha instance as Entidade. Joining to
            // vendas keeps only lines of the listed sales, and a duplicated sale ID duplicates its
            // rows.
            return linhasAtuais.Join(produtosAtuais, linha => linha.ID, produto => produto.LinhaID, (linha, produto) => new { linha, produto }).Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto }).Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new EntidadeVendaProduto() { Entidade = a.a.linha, VendaProduto = a.vendaProduto });
        }
        /// <summary>
        /// Ignores any filter and reads all products and lines. Distinct collapses repeats when
        /// many sale lines belong to the same line, comparing by the type's default equality.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto) => vendasProduto.Join(virtualDatabase.TodosProdutos, vendaProduto => vendaProduto.ProdutoID, produto => produto.ID, (vendaProduto, produto) => new { vendaProduto, produto }).Join(virtualDatabase.TodasLinhas, a => a.produto.LinhaID, linha => linha.ID, (a, linha) => linha).Distinct();
        /// <summary>
        /// A new Linha receives ID, Nome and both visibility flags.
        /// </summary>
        public override Entidade Clone() => new Linha { ID = ID, Nome = Nome, Visivel = Visivel, VisivelForaDoPeriodo = VisivelForaDoPeriodo };
        /// <summary>
        /// Produces the same distinct line list as the previous overload, derived from
        /// vendasProduto.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas) => vendasProduto.Join(virtualDatabase.TodosProdutos, vendaProduto => vendaProduto.ProdutoID, produto => produto.ID, (vendaProduto, produto) => new { vendaProduto, produto }).Join(virtualDatabase.TodasLinhas, a => a.produto.LinhaID, linha => linha.ID, (a, linha) => linha).Distinct();
    }
}
