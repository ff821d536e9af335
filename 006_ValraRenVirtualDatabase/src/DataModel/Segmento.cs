using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;


namespace ValraRen.VirtualDatabase.DataModel
{

    /// <summary>
    /// Define a entidade Segmento
    /// </summary>
    public class Segmento : Entidade
    {

        /// <summary>
        /// Obtém o tipo da entidade
        /// </summary>
        public override eTipo Tipo => eTipo.Segmento;

        /// <summary>
        /// Obtém uma lista filtrada das entidades 
        /// armazenadas pelo Virtual Database
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <returns></returns>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.Segmentos;

        /// <summary>
        /// Obtém uma lista das entidades armazenadas
        /// pelo Virtual Database
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <returns></returns>
        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodosSegmentos;

        /// <summary>
        /// Obtém a relação de vendas-produtos para 
        /// esta entidade de forma assíncrona
        /// </summary>
        /// <param name="virtualDatabase"></param>
        /// <param name="apenasFiltrados"></param>
        /// <returns></returns>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) => await Task.Run(() => from VendaProduto vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                                                                                                                                           join Venda vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on vendasProdutos.VendaID equals vendas.ID
                                                                                                                                           join Segmento segmentos in (apenasFiltrados ? virtualDatabase.Segmentos : virtualDatabase.TodosSegmentos) on vendas.SegmentoID equals segmentos.ID
                                                                                                                                           select new EntidadeVendaProduto
                                                                                                                                           {
                                                                                                                                               // The inner joins drop any sales-product without a
                                                                                                                                               // sale in the chosen set and any sale whose
                                                                                                                                               // SegmentoID has no segment there. With
                                                                                                                                               // apenasFiltrados true, sales in a segment left out
                                                                                                                                               // of Segmentos therefore vanish from the result even
                                                                                                                                               // if the sale itself is in Vendas. The result entity
                                                                                                                                               // is a new Segmento with only ID and Nome: Visivel
                                                                                                                                               // and VisivelForaDoPeriodo are not carried over, and
                                                                                                                                               // edits to it stay off the stored segment. Task.Run
                                                                                                                                               // only composes the query, and the joins run later,
                                                                                                                                               // when the result is enumerated.
                                                                                                                                               Entidade = new Segmento { ID = segmentos.ID, Nome = segmentos.Nome },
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
                                                                                                                                           join Segmento segmentos in (apenasFiltrados ? virtualDatabase.Segmentos : virtualDatabase.TodosSegmentos) on vendas.SegmentoID equals segmentos.ID
                                                                                                                                           where vendas.Emissao >= inicio && vendas.Emissao <= fim
                                                                                                                                           select new EntidadeVendaProduto
                                                                                                                                           {
                                                                                                                                               // The date filter compares each sale's Emissao with
                                                                                                                                               // inicio and fim inclusively, so a sale issued on
                                                                                                                                               // fim is kept. An inicio equal to fim keeps exactly
                                                                                                                                               // one day of sales, and an inicio after fim returns
                                                                                                                                               // an empty sequence. Because the condition is on the
                                                                                                                                               // sale, all sales-products of a sale in range stay
                                                                                                                                               // together. Apart from this filter, the joins and
                                                                                                                                               // the detached ID-and-Nome projection match the
                                                                                                                                               // undated overload.
                                                                                                                                               Entidade = new Segmento { ID = segmentos.ID, Nome = segmentos.Nome },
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
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados) => from Segmento segmento in (apenasFiltrados ? virtualDatabase.Segmentos : virtualDatabase.TodosSegmentos)
                                                                                                                                                                                     join Venda venda in vendas on segmento.ID equals venda.SegmentoID
                                                                                                                                                                                     join VendaProduto vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                                                                                                                                                                                     select new EntidadeVendaProduto
                                                                                                                                                                                     {
                                                                                                                                                                                         Entidade = segmento,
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
                                                                                                                         join Segmento s in virtualDatabase.TodosSegmentos on v.SegmentoID equals s.ID
                                                                                                                         select s).Distinct();

        /// <summary>
        /// Cria um clone desta entidade
        /// </summary>
        /// <returns></returns>
        public override Entidade Clone()
        {
            // Copying both visibility flags lets the copy be shown or hidden independently of the
            // original, with no field left at its default. The async projections differ in this,
            // since they keep only ID and Nome.
            return new Segmento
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
                                                                                                                                        join Segmento s in virtualDatabase.TodosSegmentos on v.SegmentoID equals s.ID
                                                                                                                                        select s).Distinct();
    }

}
