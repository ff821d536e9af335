using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    public class ClienteCampo3 : Entidade
    {
        public override eTipo Tipo => eTipo.ClienteCampo3;

        /// <summary>
        /// Returns only the filtered Campo3 collection; ListaTodos below returns every row.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase)
        {
            return virtualDatabase.ClientesCampos3;
        }

        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
        {
            return virtualDatabase.TodosClientesCampos3;
        }

        /// <summary>
        /// Task.Run only builds the LINQ join chain, which is deferred, so the joins themselves run
        /// later, when the caller enumerates the result.
        /// </summary>
        public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
        {
            return await Task.Run(() =>
            {
                // The same flag picks each of the four sources, so a row left out of any filtered
                // collection removes the product line from the result.
                var vp = !apenasFiltrados ? virtualDatabase.TodasVendasProduto : virtualDatabase.VendasProduto;

                var v = !apenasFiltrados ? virtualDatabase.TodasVendas : virtualDatabase.Vendas;

                var vpv = vp.Join(v, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID, (vendasProdutos, vendas) => new
                {
                    vendasProdutos,
                    vendas
                });

                var c = !apenasFiltrados ? virtualDatabase.TodosClientes : virtualDatabase.Clientes;

                var vpvc = vpv.Join(c, a => a.vendas.ClienteID, clientes => clientes.ID, (a, clientes) => new
                {
                    a.vendasProdutos,
                    a.vendas,
                    clientes
                });

                var c3 = !apenasFiltrados ? virtualDatabase.TodosClientesCampos3 : virtualDatabase.ClientesCampos3;

                var evp = vpvc.Join(c3, a => a.clientes.Campo3ID, campos3 => campos3.ID, (a, campos3) => new
                {
                    a.vendasProdutos,
                    a.vendas,
                    a.clientes,
                    campos3
                });

                // Makes a fresh ClienteCampo3 that carries only ID and Nome, so Visivel and
                // VisivelForaDoPeriodo stay at their defaults. For example, a line with VendaID 5,
                // sale 5 with ClienteID 9 and customer 9 with Campo3ID 2 yields an Entidade with
                // ID 2.
                return evp.Select(a => new EntidadeVendaProduto
                {
                    Entidade = new ClienteCampo3
                    {
                        ID = a.campos3.ID,
                        Nome = a.campos3.Nome,
                    },
                    VendaProduto = a.vendasProdutos
                });
            });
        }

        /// <summary>
        /// Uses the same join chain as the overload without dates, then keeps only sales whose
        /// Emissao lies in the date range.
        /// </summary>
        public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
        {
            return await Task.Run(() =>
            {
                var vp = !apenasFiltrados ? virtualDatabase.TodasVendasProduto : virtualDatabase.VendasProduto;
                var v = !apenasFiltrados ? virtualDatabase.TodasVendas : virtualDatabase.Vendas;

                var vpv = vp.Join(v, vendaProduto => vendaProduto.VendaID, vendas => vendas.ID, (vendaProduto, vendas) => new
                {
                    vendasProdutos = vendaProduto,
                    vendas
                });

                var cl = !apenasFiltrados ? virtualDatabase.TodosClientes : virtualDatabase.Clientes;

                var vpvc = vpv.Join(cl, a => a.vendas.ClienteID, clientes => clientes.ID, (a, clientes) => new
                {
                    a.vendasProdutos,
                    a.vendas,
                    clientes
                });

                var c3 = !apenasFiltrados ? virtualDatabase.TodosClientesCampos3 : virtualDatabase.ClientesCampos3;

                // Both bounds are inclusive, so passing the same date as inicio and fim keeps the
                // sales of that one day.
                var vpvc1 = vpvc.Join(c3, a => a.clientes.Campo3ID, campos3 => campos3.ID, (a, campos3) => new
                {
                    a.vendasProdutos,
                    a.vendas,
                    a.clientes,
                    campos3
                }).Where(a => a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim);

                return vpvc1.Select(a => new EntidadeVendaProduto
                {
                    Entidade = new ClienteCampo3
                    {
                        ID = a.campos3.ID,
                        Nome = a.campos3.Nome
                    },
                    VendaProduto = a.vendasProdutos
                });
            });
        }

        /// <summary>
        /// Joins from the Campo3 side into the vendas and vendasProdutos lists given by the caller.
        /// The flag filters only the Campo3 and customer collections. Entidade here is the
        /// database's own Campo3 instance, not a trimmed copy as in the async overloads.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
        {
            var clientescampos3 = !apenasFiltrados ? virtualDatabase.TodosClientesCampos3 : virtualDatabase.ClientesCampos3;
            var clientes = !apenasFiltrados ? virtualDatabase.TodosClientes : virtualDatabase.Clientes;

            var evp = clientescampos3.Join(clientes, clienteCampo3 => clienteCampo3.ID, cliente => cliente.Campo3ID, (clienteCampo3, cliente) => new
            {
                clienteCampo3,
                cliente,
            }).Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new
            {
                a.clienteCampo3,
                a.cliente,
                venda
            }).Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new EntidadeVendaProduto
            {
                Entidade = a.clienteCampo3,
                VendaProduto = vendaProduto,
            });

            return evp;
        }

        /// <summary>
        /// Always uses the unfiltered sale, customer and Campo3 collections. When several product
        /// lines reach the same Campo3 instance, Distinct keeps a single element.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        {
            var evp = vendasProduto.
                Join(virtualDatabase.TodasVendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new
                {
                    vendaProduto,
                    venda
                }).
                Join(virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new
                {
                    a.vendaProduto,
                    a.venda,
                    cliente
                }).
                Join(virtualDatabase.TodosClientesCampos3, a => a.cliente.Campo3ID, campo3 => campo3.ID, (a, campo3) => campo3);

            return evp.Distinct();
        }

        /// <summary>
        /// Copies ID, Nome and both visibility flags into a new instance, so changing the clone
        /// leaves the original untouched.
        /// </summary>
        public override Entidade Clone()
        {
            return new ClienteCampo3
            {
                ID = this.ID,
                Nome = this.Nome,
                Visivel = this.Visivel,
                VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
            };
        }

        /// <summary>
        /// Finds the Campo3 entities through the given sales alone, joining each sale to its
        /// customer and then to that customer's Campo3 over the unfiltered collections.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
        {
            var evp = vendas.
                Join(virtualDatabase.TodosClientes, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new
                {
                    venda,
                    cliente
                }).
                Join(virtualDatabase.TodosClientesCampos3, a => a.cliente.Campo3ID, campo3 => campo3.ID, (a, campo3) => campo3);

            return evp.Distinct();
        }
    }
}
