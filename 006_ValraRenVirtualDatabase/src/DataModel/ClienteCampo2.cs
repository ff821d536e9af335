using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;
namespace ValraRen.VirtualDatabase.DataModel
{
    public class ClienteCampo2 : Entidade
    {
        public override eTipo Tipo => eTipo.Cliente_Campos2;

        public override IEnumerable<Entidade> Lista(Database virtualDatabase)
        {
            return virtualDatabase.ClientesCampos2;
        }
        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
        {
            return virtualDatabase.TodosClientesCampos2;
        }
        /// <summary>
        /// Runs the join through Task.Run so the override can be awaited. When apenasFiltrados is
        /// true, all four sources switch to their filtered collections together, so a product is
        /// dropped if its sale, client or Campo2 has been filtered out.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
        {
            return await Task.Run(() =>
            {
                return from vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                       join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas)
                            on vendasProdutos.VendaID equals vendas.ID
                       join clientes in (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes)
                           on vendas.ClienteID equals clientes.ID
                       join campos2 in (apenasFiltrados ? virtualDatabase.ClientesCampos2 : virtualDatabase.TodosClientesCampos2)
                           on clientes.Campo2ID equals campos2.ID
                       select new EntidadeVendaProduto()
                       {
                           // Each row gets a new ClienteCampo2 holding only ID and Nome, so
                           // Visivel and VisivelForaDoPeriodo keep their default values on the
                           // result.
                           Entidade = new ClienteCampo2() { ID = campos2.ID, Nome = campos2.Nome },
                           VendaProduto = vendasProdutos
                       };
            });
        }


        /// <summary>
        /// Follows the same chain as the overload above, plus a filter on the sale's Emissao that
        /// includes both ends of the range. With inicio and fim set to the same day, only that
        /// day's sales are kept.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
        {
            return await Task.Run(() =>
            {
                return from vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                       join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas)
                            on vendasProdutos.VendaID equals vendas.ID
                       join clientes in (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes)
                           on vendas.ClienteID equals clientes.ID
                       join campos2 in (apenasFiltrados ? virtualDatabase.ClientesCampos2 : virtualDatabase.TodosClientesCampos2)
                           on clientes.Campo2ID equals campos2.ID
                       where vendas.Emissao >= inicio && vendas.Emissao <= fim
                       select new EntidadeVendaProduto()
                       {
                           Entidade = new ClienteCampo2() { ID = campos2.ID, Nome = campos2.Nome },
                           VendaProduto = vendasProdutos
                       };
            });
        }

        /// <summary>
        /// Joins in the opposite direction, starting from Campo2 and working outward, and matches
        /// against the sales and products the caller passes in rather than the database's own
        /// lists.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
        {
            return from clienteCampo2 in (apenasFiltrados ? virtualDatabase.ClientesCampos2 : virtualDatabase.TodosClientesCampos2)
                   join cliente in (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes) on clienteCampo2.ID equals cliente.Campo2ID
                   join venda in vendas on cliente.ID equals venda.ClienteID
                   join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                   select new EntidadeVendaProduto()
                   {
                       // Unlike the async overloads, this returns the stored Campo2 object itself
                       // instead of building a new one.
                       Entidade = clienteCampo2,
                       VendaProduto = vendaProduto
                   };
        }
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        {
            return (from vendaProduto in vendasProduto
                   join venda in virtualDatabase.TodasVendas on vendaProduto.VendaID equals venda.ID
                   join cliente in virtualDatabase.TodosClientes on venda.ClienteID equals cliente.ID
                   join campo2 in virtualDatabase.TodosClientesCampos2 on cliente.Campo2ID equals campo2.ID
                   select campo2).Distinct();
        }
        /// <summary>
        /// Copies all four fields into a new object, so visibility flags set on the clone leave the
        /// original unchanged.
        /// </summary>
        public override Entidade Clone()
        {
            return new ClienteCampo2()
            {
                ID = this.ID,
                Nome = this.Nome,
                Visivel = this.Visivel,
                VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
            };
        }

        /// <summary>
        /// Finds each Campo2 from the given sales alone, looking up each sale's client among all
        /// clients whatever filter is active.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
        {
            return (from venda in vendas
                   join cliente in virtualDatabase.TodosClientes on venda.ClienteID equals cliente.ID
                   join campo2 in virtualDatabase.TodosClientesCampos2 on cliente.Campo2ID equals campo2.ID
                   select campo2).Distinct();
        }
    }
}
