using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;


namespace ValraRen.VirtualDatabase.DataModel
{

    /// <summary>
    /// Define a entidade Representante
    /// </summary>
    public class Representante : Entidade
    {

        /// <summary>
        /// Obtém o tipo da entidade
        /// </summary>
        public override eTipo Tipo => eTipo.Representante;

        /// <summary>
        /// Obtém uma lista filtrada das entidades 
        /// armazenadas pelo Virtual Database
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <returns></returns>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.Representantes;

        /// <summary>
        /// Obtém uma lista com todas as entidades 
        /// armazenadas pelo Virtual Database
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <returns></returns>
        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodosRepresentantes;

        /// <summary>
        /// Obtém a relação de vendas-produtos para 
        /// esta entidade de forma assíncrona
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <param name="apenasFiltrados"></param>
        /// <returns></returns>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) => await Task.Run(() => from VendaProduto vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                                                                                                                                           join Venda vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on vendasProdutos.VendaID equals vendas.ID
                                                                                                                                           join Representante representantes in (apenasFiltrados ? virtualDatabase.Representantes : virtualDatabase.TodosRepresentantes) on vendas.RepresentanteID equals representantes.ID
                                                                                                                                           select new EntidadeVendaProduto
                                                                                                                                           {
                                                                                                                                               // Both joins are inner joins, so a sales-product
                                                                                                                                               // whose VendaID matches no sale, or a sale whose
                                                                                                                                               // RepresentanteID matches no representative in the
                                                                                                                                               // chosen set, yields no row. With apenasFiltrados
                                                                                                                                               // true, a sale by a representative absent from
                                                                                                                                               // Representantes therefore drops out of the result.
                                                                                                                                               // The entity is a new Representante holding only ID
                                                                                                                                               // and Nome: the visibility flags are not copied, and
                                                                                                                                               // changes to it do not reach the stored
                                                                                                                                               // representative. The query is only composed inside
                                                                                                                                               // Task.Run, because standard LINQ operators defer
                                                                                                                                               // the joins until the caller enumerates the result.
                                                                                                                                               Entidade = new Representante { ID = representantes.ID, Nome = representantes.Nome },
                                                                                                                                               VendaProduto = vendasProdutos
                                                                                                                                           });

        /// <summary>
        /// Obtém a relação de vendas-produtos para
        /// esta entidade de forma assíncrona e filtrada por data
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <param name="apenasFiltrados"></param>
        /// <param name="inicio"></param>
        /// <param name="fim"></param>
        /// <returns></returns>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim) => await Task.Run(() => from VendaProduto vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                                                                                                                                           join Venda vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on vendasProdutos.VendaID equals vendas.ID
                                                                                                                                           join Representante representantes in (apenasFiltrados ? virtualDatabase.Representantes : virtualDatabase.TodosRepresentantes) on vendas.RepresentanteID equals representantes.ID
                                                                                                                                           where vendas.Emissao >= inicio && vendas.Emissao <= fim
                                                                                                                                           select new EntidadeVendaProduto
                                                                                                                                           {
                                                                                                                                               // This uses the same join chain as the overload
                                                                                                                                               // without dates, plus a filter on the sale's Emissao
                                                                                                                                               // that includes both ends. If inicio equals fim,
                                                                                                                                               // only sales issued on that single day pass, and if
                                                                                                                                               // inicio is later than fim, nothing passes. The
                                                                                                                                               // filter applies per sale after the joins, so every
                                                                                                                                               // sales-product of a passing sale is kept and every
                                                                                                                                               // sales-product of a failing one is dropped. As in
                                                                                                                                               // the other async overload, the entity is a detached
                                                                                                                                               // copy that carries only ID and Nome.
                                                                                                                                               Entidade = new Representante { ID = representantes.ID, Nome = representantes.Nome },
                                                                                                                                               VendaProduto = vendasProdutos
                                                                                                                                           });

        /// <summary>
        /// Obtém a relação de vendas-produtos para
        /// esta entidade
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <param name="vendas"></param>
        /// <param name="vendasProdutos"></param>
        /// <param name="apenasFiltrados"></param>
        /// <returns></returns>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados) => from Representante representante in (apenasFiltrados ? virtualDatabase.Representantes : virtualDatabase.TodosRepresentantes)
                                                                                                                                                                                     join Venda venda in vendas on representante.ID equals venda.RepresentanteID
                                                                                                                                                                                     join VendaProduto vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                                                                                                                                                                                     select new EntidadeVendaProduto
                                                                                                                                                                                     {
                                                                                                                                                                                         Entidade = representante,
                                                                                                                                                                                         VendaProduto = vendaProduto
                                                                                                                                                                                     };

        /// <summary>
        /// Lista apenas as entidades relacionadas 
        /// as VendasProdutos informadas
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <param name="vendasProduto"></param>
        /// <returns></returns>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto) => (from VendaProduto vp in vendasProduto
                                                                                                                          join Venda v in virtualDatabase.TodasVendas on vp.VendaID equals v.ID
                                                                                                                          join Representante r in virtualDatabase.TodosRepresentantes on v.RepresentanteID equals r.ID
                                                                                                                          select r).Distinct();

        /// <summary>
        /// Cria um clone desta entidade
        /// </summary>
        /// <returns></returns>
        public override Entidade Clone()
        {
            // The visibility flags are copied along with ID and Nome, so a caller can change
            // visibility on the copy without touching the original. The projections in the async
            // queries, by contrast, carry only ID and Nome.
            return new Representante
            {
                ID = ID,
                Nome = Nome,
                Visivel = Visivel,
                VisivelForaDoPeriodo = VisivelForaDoPeriodo
            };
        }

        /// <summary>
        /// Lista apenas as entidades relacionadas
        /// as vendas e vendasProduto informadas
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <param name="vendasProduto"></param>
        /// <param name="vendas"></param>
        /// <returns></returns>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas) => (from Venda v in vendas
                                                                                                                                        join Representante r in virtualDatabase.TodosRepresentantes on v.RepresentanteID equals r.ID
                                                                                                                                        select r).Distinct();
    }

}
