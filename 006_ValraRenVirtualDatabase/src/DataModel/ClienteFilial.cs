/*
 * Groups clients that share a CnpjInicio into one entity and uses that grouping in sales queries
 * over a Database. Lista and ListaTodos build the groups from the selected or the full client set
 * through GetClientesFiliaisFromClientes. GetClientesFromFiliais works the other way, turning
 * chosen client IDs back into every client in the same groups. The sales-product methods join
 * product lines to sales by VendaID and sales to clients by ClienteID, using the current selection
 * sets when apenasFiltrados is true and the full sets otherwise.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    public class ClienteFilial : Entidade
    {
        /// <summary>
        /// Member clients as ID and name pairs; Filtros returns this same array.
        /// </summary>
        public (int ClienteID, string ClienteNome)[] Clientes { get; set; }
        public int Filiais { get; set; }
        public override eTipo Tipo => eTipo.ClienteFilial;
        public override (int, string)[] Filtros => Clientes;
        /// <summary>
        /// Starts empty so that GetHashCode and Equals on an instance made by the parameterless
        /// constructor do not dereference null.
        /// </summary>
        public string CnpjInicio { get; set; } = string.Empty;

        public ClienteFilial()
        {

        }

        /// <summary>
        /// clientes must not be empty, because First() throws on an empty array; the first member
        /// gives the ID, e.g. {(12,"A"),(30,"B")} gives ID 12.
        /// </summary>
        public ClienteFilial(
            (int ClienteID, string ClienteNome)[] clientes
            , string nome
            , string cnpjInicio
            , int filiais
        )
        {
            Clientes = clientes;
            ID = clientes.First().ClienteID;
            Nome = nome;
            CnpjInicio = cnpjInicio;
            Filiais = filiais;
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase) =>
            GetClientesFiliaisFromClientes(virtualDatabase.Clientes);

        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) =>
            GetClientesFiliaisFromClientes(virtualDatabase.TodosClientes);

        /// <summary>
        /// Hashes CnpjInicio only, which matches Equals, so groups with the same CnpjInicio land in
        /// the same bucket whatever their ID or members.
        /// </summary>
        public override int GetHashCode() => unchecked(-295122288 * -1521134295) + CnpjInicio.GetHashCode();

        public override bool Equals(object obj) =>
            obj is ClienteFilial filial && CnpjInicio.Equals(filial.CnpjInicio);

        /// <summary>
        /// Collects the distinct CnpjInicio values of the database.Clientes entries whose ID is
        /// requested, then returns every client with one of those values. If clients 5 and 9 share
        /// a CnpjInicio, passing {5} yields both. IDs that are not in database.Clientes add
        /// nothing.
        /// </summary>
        public static IEnumerable<Cliente> GetClientesFromFiliais(IEnumerable<int> idsClientesFiliais, Database database)
        {
            var cnpjsInicio = (
                from cliente in database.Clientes
                join id in idsClientesFiliais on cliente.ID equals id
                select cliente.CnpjInicio
            ).Distinct();

            return from cliente in database.Clientes
                   join cnpjInicio in cnpjsInicio on cliente.CnpjInicio equals cnpjInicio
                   select cliente;
        }

        /// <summary>
        /// Returns null for null input; otherwise returns one group per distinct CnpjInicio, whose
        /// first client gives ID and Nome. Filiais stays 0.
        /// </summary>
        private IEnumerable<ClienteFilial>? GetClientesFiliaisFromClientes(
            IEnumerable<Cliente>? clientes
        ) =>
            clientes == null
                ? null
                : from cliente in clientes
                  group cliente by cliente.CnpjInicio into grupo
                  let primeiro = grupo.First()
                  select new ClienteFilial
                  {
                      ID = primeiro.ID,
                      Clientes = grupo.Select(item => (item.ID, item.Nome)).ToArray(),
                      Nome = primeiro.Nome,
                      CnpjInicio = grupo.Key
                  };

        /// <summary>
        /// Groups each joined row by its CnpjInicio together with the product line, so each product
        /// line gets a ClienteFilial holding the clients joined to it and named after the first.
        /// The query is deferred, so Task.Run only builds it and the joins run when the result is
        /// enumerated.
        /// </summary>
        public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(
            Database virtualDatabase,
            bool apenasFiltrados
        ) =>
            await Task.Run(
                () =>
                    from vendasProdutos in
                        apenasFiltrados
                            ? virtualDatabase.VendasProduto
                            : virtualDatabase.TodasVendasProduto
                    join vendas in
                        apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas
                        on vendasProdutos.VendaID equals vendas.ID
                    join clientes in
                        apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes
                        on vendas.ClienteID equals clientes.ID
                    group new { vendas, clientes } by new { clientes.CnpjInicio, vendasProdutos } into g
                    let primeiroCliente = g.First().clientes
                    select new EntidadeVendaProduto
                    {
                        Entidade = new ClienteFilial
                        {
                            ID = primeiroCliente.ID,
                            Clientes = g.Select(
                                    cliente => (cliente.clientes.ID, cliente.clientes.Nome)
                                )
                                .ToArray(),
                            Nome = primeiroCliente.Nome,
                            CnpjInicio = g.Key.CnpjInicio
                        },
                        VendaProduto = g.Key.vendasProdutos
                    }
            );

        /// <summary>
        /// Emissao bounds are inclusive, so inicio equal to fim keeps only that day's sales. Each
        /// row carries the joined Cliente itself, with no grouping.
        /// </summary>
        public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(
            Database virtualDatabase,
            bool apenasFiltrados,
            DateOnly inicio,
            DateOnly fim
        ) =>
            await Task.Run(
                () =>
                    from vendasProdutos in
                        apenasFiltrados
                            ? virtualDatabase.VendasProduto
                            : virtualDatabase.TodasVendasProduto
                    join vendas in
                        apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas
                        on vendasProdutos.VendaID equals vendas.ID
                    join clientes in
                        apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes
                        on vendas.ClienteID equals clientes.ID
                    where
                        vendas.Emissao >= inicio && vendas.Emissao <= fim
                    select new EntidadeVendaProduto
                    {
                        Entidade = clientes,
                        VendaProduto = vendasProdutos
                    }
            );

        /// <summary>
        /// Drops sales that have no client in the chosen set and product lines that have no
        /// matching sale; each remaining pair yields an entry whose entity is the Cliente.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(
            Database virtualDatabase,
            List<Venda> vendas,
            List<VendaProduto> vendasProdutos,
            bool apenasFiltrados
        ) =>
            from item in
                from cliente in
                    apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes
                join venda in vendas on cliente.ID equals venda.ClienteID
                select new { cliente, venda }
            join vendaProduto in vendasProdutos on item.venda.ID equals vendaProduto.VendaID
            select new EntidadeVendaProduto { Entidade = item.cliente, VendaProduto = vendaProduto };

        public override IEnumerable<Entidade>? Lista(
            Database virtualDatabase,
            IEnumerable<VendaProduto> vendasProduto
        ) =>
            (
                from vendaProduto in vendasProduto
                join venda in virtualDatabase.TodasVendas on vendaProduto.VendaID equals venda.ID
                join cliente in virtualDatabase.TodosClientes
                    on venda.ClienteID equals cliente.ID
                select cliente
            ).Distinct();

        /// <summary>
        /// ToArray gives the clone its own Clientes array, so editing one array leaves the other
        /// unchanged; a null array stays null.
        /// </summary>
        public override Entidade Clone() =>
            new ClienteFilial
            {
                ID = ID,
                Nome = Nome,
                Visivel = Visivel,
                VisivelForaDoPeriodo = VisivelForaDoPeriodo,
                CnpjInicio = CnpjInicio,
                Clientes = Clientes?.ToArray(),
                Filiais = Filiais
            };

        public override IEnumerable<Entidade>? Lista(
            Database virtualDatabase,
            List<VendaProduto> vendasProduto,
            List<Venda> vendas
        ) =>
            (
                from venda in vendas
                join cliente in virtualDatabase.TodosClientes
                    on venda.ClienteID equals cliente.ID
                select cliente
            ).Distinct();
    }
}
