namespace ValraRen.VirtualDatabase.DataModel
{
    public class ClienteCampo5 : Entidade
    {
        /// <summary>
        /// Tags this entity kind so callers can tell it apart from the other Entidade subclasses.
        /// </summary>
        public override Cyreren.Services.Model.eTipo Tipo => Cyreren.Services.Model.eTipo.ClienteCampo5;

        /// <summary>
        /// Returns the filtered collection; ListaTodos below returns the unfiltered one.
        /// </summary>
        public override System.Collections.Generic.IEnumerable<Entidade> Lista(Database virtualDatabase) =>
            virtualDatabase.ClientesCampos5;

        public override System.Collections.Generic.IEnumerable<Entidade> ListaTodos(Database virtualDatabase) =>
            virtualDatabase.TodosClientesCampos5;

        public override async System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<ValraRen.VirtualDatabase.Model.EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) =>
            await System.Threading.Tasks.Task.Run(() => 
                System.Linq.Enumerable.Join(
                    System.Linq.Enumerable.Join(
                        System.Linq.Enumerable.Join(
                            (apenasFiltrados == false) ? virtualDatabase.TodasVendasProduto : virtualDatabase.VendasProduto,
                            (apenasFiltrados == false) ? virtualDatabase.TodasVendas : virtualDatabase.Vendas,
                            vendasProdutos => vendasProdutos.VendaID,
                            vendas => vendas.ID,
                            (vendasProdutos, vendas) => new { vendasProdutos, vendas }),
                        (apenasFiltrados == false) ? virtualDatabase.TodosClientes : virtualDatabase.Clientes,
                        a => a.vendas.ClienteID,
                        clientes => clientes.ID,
                        (a, clientes) => new { a, clientes }),
                    (apenasFiltrados == false) ? virtualDatabase.TodosClientesCampos5 : virtualDatabase.ClientesCampos5,
                    a => a.clientes.Campo5ID,
                    campos5 => campos5.ID,
                    (a, campos5) => new Model.EntidadeVendaProduto
                    {
                        Entidade = new ClienteCampo5 { ID = campos5.ID, Nome = campos5.Nome },
                        VendaProduto = a.a.vendasProdutos
                    }
                )
            );

        /// <summary>
        /// Same join chain as the overload above, followed by a filter on the sale's Emissao. The
        /// filter keeps dates from inicio to fim with both ends included, so a sale issued exactly
        /// on fim stays in. The a.a.a path walks back through the nested anonymous pairs to reach
        /// the sale and the sale item.
        /// </summary>
        public override async System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<ValraRen.VirtualDatabase.Model.EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, System.DateOnly inicio, System.DateOnly fim) =>
            await System.Threading.Tasks.Task.Run(() =>
                System.Linq.Enumerable.Select(
                    System.Linq.Enumerable.Where(
                        System.Linq.Enumerable.Join(
                            System.Linq.Enumerable.Join(
                                System.Linq.Enumerable.Join(
                                        (apenasFiltrados == false) ? virtualDatabase.TodasVendasProduto : virtualDatabase.VendasProduto,
                                        (apenasFiltrados == false) ? virtualDatabase.TodasVendas : virtualDatabase.Vendas,
                                        vendasProdutos => vendasProdutos.VendaID,
                                        vendas => vendas.ID,
                                        (vendasProdutos, vendas) => new { vendasProdutos, vendas }),
                                    (apenasFiltrados == false) ? virtualDatabase.TodosClientes : virtualDatabase.Clientes,
                                    a => a.vendas.ClienteID,
                                    clientes => clientes.ID,
                                    (a, clientes) => new { a, clientes }),
                                (apenasFiltrados == false) ? virtualDatabase.TodosClientesCampos5 : virtualDatabase.ClientesCampos5,
                                a => a.clientes.Campo5ID,
                                campos5 => campos5.ID,
                                (a, campos5) => new { a, campos5 }),
                            a => a.a.a.vendas.Emissao >= inicio && a.a.a.vendas.Emissao <= fim),
                        a => new Model.EntidadeVendaProduto
                        {
                            Entidade = new ClienteCampo5 { ID = a.campos5.ID, Nome = a.campos5.Nome },
                            VendaProduto = a.a.a.vendasProdutos
                        }
                    )
            );

        public override System.Collections.Generic.IEnumerable<Entidade> Lista(Database virtualDatabase, System.Collections.Generic.IEnumerable<VendaProduto> vendasProduto) =>
            System.Linq.Enumerable.Distinct(
                System.Linq.Enumerable.Join(
                    System.Linq.Enumerable.Join(
                        System.Linq.Enumerable.Join(
                            vendasProduto,
                            virtualDatabase.TodasVendas,
                            vendaProduto => vendaProduto.VendaID,
                            venda => venda.ID,
                            (vendaProduto, venda) => new { vendaProduto, venda }),
                        virtualDatabase.TodosClientes,
                        a => a.venda.ClienteID,
                        cliente => cliente.ID,
                        (a, cliente) => new { a, cliente }),
                    virtualDatabase.TodosClientesCampos5,
                    a => a.cliente.Campo5ID,
                    campo5 => campo5.ID,
                    (a, campo5) => campo5
                )
            );

        /// <summary>
        /// Runs the chain in reverse, starting from the ClienteCampo5 records, so output follows
        /// their order. The vendas and vendasProdutos lists are used as given; only the
        /// ClienteCampo5 and client sources depend on apenasFiltrados. Unlike the async overloads,
        /// Entidade is the stored ClienteCampo5 instance itself, not a new object.
        /// </summary>
        public override System.Collections.Generic.IEnumerable<ValraRen.VirtualDatabase.Model.EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, System.Collections.Generic.List<Venda> vendas, System.Collections.Generic.List<VendaProduto> vendasProdutos, bool apenasFiltrados) =>
            System.Linq.Enumerable.Join(
                System.Linq.Enumerable.Join(
                    System.Linq.Enumerable.Join(
                        (apenasFiltrados == false) ? virtualDatabase.TodosClientesCampos5 : virtualDatabase.ClientesCampos5,
                        (apenasFiltrados == false) ? virtualDatabase.TodosClientes : virtualDatabase.Clientes,
                        clienteCampo5 => clienteCampo5.ID,
                        cliente => cliente.Campo5ID,
                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }),
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a, venda }),
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new Model.EntidadeVendaProduto {  Entidade = a.a.clienteCampo5, VendaProduto = vendaProduto }
            );

        /// <summary>
        /// Copies ID, Nome and both visibility flags into a new instance, so changes to the clone
        /// leave the stored record unchanged.
        /// </summary>
        public override Entidade Clone() =>
            new ClienteCampo5 { ID = this.ID, Nome = Nome, Visivel = Visivel, VisivelForaDoPeriodo = VisivelForaDoPeriodo };

        public override System.Collections.Generic.IEnumerable<Entidade> Lista(Database virtualDatabase, System.Collections.Generic.List<VendaProduto> vendasProduto, System.Collections.Generic.List<Venda> vendas) =>
            System.Linq.Enumerable.Distinct(
                System.Linq.Enumerable.Join(
                    System.Linq.Enumerable.Join(
                        vendas,
                        virtualDatabase.TodosClientes,
                        venda => venda.ClienteID,
                        cliente => cliente.ID,
                        (venda, cliente) => new { venda, cliente }),
                    virtualDatabase.TodosClientesCampos5,
                    a => a.cliente.Campo5ID,
                    campo5 => campo5.ID,
                    (a, campo5) => campo5
                )
            );
    }
}
