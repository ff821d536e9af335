/*
 * Represents a client-linked entity (ClienteCampo1) over the in-memory Database and links
 * product-sale lines to it. Each query chains inner joins from a sale line to its sale (Venda),
 * then to the sale's client (Cliente), then to the client's ClienteCampo1 through Campo1ID. The
 * apenasFiltrados flag picks, for every collection in a query, either the filtered set or the full
 * set. The async variants only build deferred LINQ queries inside Task.Run, so the joins run when
 * the caller enumerates the result.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using ValraRen.VirtualDatabase.Model;
using Dapper;
using Cyreren.Services.Model;



namespace ValraRen.VirtualDatabase.DataModel
{
    public class ClienteCampo1 : Entidade
    {
        public override eTipo Tipo => eTipo.ClienteCampo1;

        /// <summary>
        /// Returns the filtered set of these entities; ListaTodos below returns the full set.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase)
        {
            return virtualDatabase.ClientesCampos1;
        }

        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
        {
            return virtualDatabase.TodosClientesCampos1;
        }

        /// <summary>
        /// Because every join is an inner join, a sale line is dropped if its sale, client or
        /// ClienteCampo1 is missing from the chosen sets. For example, a line whose client has
        /// Campo1ID 7 yields one entry with Entidade.ID 7 only if ID 7 is in the chosen
        /// ClienteCampo1 set.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) => await Task.Run(() =>
        {
            // When apenasFiltrados is true, all four filtered sets are used together, so filtering
            // out any one link removes the line.
            var qVendasProdutos = (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto);
            var qVendas = (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas);
            var qClientes = (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes);
            var qClientesCampos1 = (apenasFiltrados ? virtualDatabase.ClientesCampos1 : virtualDatabase.TodosClientesCampos1);

            var join1 = qVendasProdutos.Join<VendaProduto, Venda, int, (VendaProduto vendasProdutos, Venda vendas)>(qVendas,
                vendasProdutos => vendasProdutos.VendaID,
                vendas => vendas.ID,
                (vendasProdutos, vendas) => (vendasProdutos, vendas));

            var join2 = join1.Join<(VendaProduto vendasProdutos, Venda vendas), Cliente, int, ((VendaProduto vendasProdutos, Venda vendas) vendaProduto, Cliente clientes)>(qClientes,
                (a) => a.vendas.ClienteID,
                clientes => clientes.ID,
                (a, clientes) => (a, clientes));

            return join2.Join<((VendaProduto vendasProdutos, Venda vendas) vendaProduto, Cliente clientes), ClienteCampo1, int, EntidadeVendaProduto>(qClientesCampos1,
                a => a.clientes.Campo1ID,
                campos1 => campos1.ID,
                (a, campos1) => new EntidadeVendaProduto
                {
                    Entidade = new ClienteCampo1 { ID = campos1.ID, Nome = campos1.Nome },
                    VendaProduto = a.vendaProduto.vendasProdutos
                });
        });

        /// <summary>
        /// Works like the overload above, but also keeps only sales whose Emissao lies in the
        /// period. Both ends are inclusive, so inicio equal to fim selects that single day.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim) => await Task.Run(() =>
        {
            var qVendasProdutos = (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto);
            var qVendas = (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas);
            var qClientes = (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes);
            var qClientesCampos1 = (apenasFiltrados ? virtualDatabase.ClientesCampos1 : virtualDatabase.TodosClientesCampos1);

            var join1 = qVendasProdutos.Join<VendaProduto, Venda, int, (VendaProduto vendasProdutos, Venda vendas)>(qVendas,
                vendasProdutos => vendasProdutos.VendaID,
                vendas => vendas.ID,
                (vendasProdutos, vendas) => (vendasProdutos, vendas));

            var join2 = join1.Join<(VendaProduto vendasProdutos, Venda vendas), Cliente, int, ((VendaProduto vendasProdutos, Venda vendas) vendaProduto, Cliente clientes)>(qClientes,
                (a) => a.vendas.ClienteID,
                clientes => clientes.ID,
                (a, clientes) => (a, clientes));

            // Unlike the overload above, this keeps the joined tuple instead of projecting at
            // once, so the period filter can still reach the sale's Emissao.
            var join3 = join2.Join<((VendaProduto vendasProdutos, Venda vendas) vendaProduto, Cliente clientes), ClienteCampo1, int, (((VendaProduto vendasProdutos, Venda vendas) vendaProduto, Cliente clientes) a, ClienteCampo1 campos1)>(qClientesCampos1,
                a => a.clientes.Campo1ID,
                campos1 => campos1.ID,
                (a, campos1) => (a, campos1));

            // Filtrando pelo período informado
            var noPeriodo = join3.Where(a => a.a.vendaProduto.vendas.Emissao >= inicio && a.a.vendaProduto.vendas.Emissao <= fim);

            return noPeriodo.Select(a => new EntidadeVendaProduto
            {
                Entidade = new ClienteCampo1 { ID = a.campos1.ID, Nome = a.campos1.Nome },
                VendaProduto = a.a.vendaProduto.vendasProdutos
            });
        });

        /// <summary>
        /// The sales and sale lines come from the caller's lists, and only clients and
        /// ClienteCampo1 come from the database. The joins start from ClienteCampo1 and walk toward
        /// the sale lines. Entidade is set to the collection's own instance, not a copy as in the
        /// async variants.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
        {
            var qClientesCampos1 = (apenasFiltrados ? virtualDatabase.ClientesCampos1 : virtualDatabase.TodosClientesCampos1);
            var qClientes = (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes);

            var join1 = qClientesCampos1.Join(qClientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente });

            var join2 = join1.Join(vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { a.clienteCampo1, a.cliente, venda });

            return join2.Join(vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new EntidadeVendaProduto
                {
                    Entidade = a.clienteCampo1,
                    VendaProduto = vendaProduto
                });
        }

        /// <summary>
        /// Always uses the full collections, whatever filtering is active, to find the
        /// ClienteCampo1 of each given sale line.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        {
            return vendasProduto
                .Join(virtualDatabase.TodasVendas,
                      a => a.VendaID,
                      venda => venda.ID,
                      (vendaProduto, venda) => new { vendaProduto, venda })
                .Join(virtualDatabase.TodosClientes,
                      a => a.venda.ClienteID,
                      cliente => cliente.ID,
                      (a, cliente) => new { a.vendaProduto, a.venda, cliente })
                .Join(virtualDatabase.TodosClientesCampos1,
                      a => a.cliente.Campo1ID,
                      campo1 => campo1.ID,
                      (a, campo1) => campo1)
                .Distinct();
        }

        /// <summary>
        /// Resolves sale to client to ClienteCampo1 from the vendas list alone, against the full
        /// collections.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
        {
            return vendas
                .Join(virtualDatabase.TodosClientes,
                      venda => venda.ClienteID,
                      cliente => cliente.ID,
                      (venda, cliente) => new { venda, cliente })
                .Join(virtualDatabase.TodosClientesCampos1,
                      a => a.cliente.Campo1ID,
                      campo1 => campo1.ID,
                      (a, campo1) => campo1)
                .Distinct();
        }

        /// <summary>
        /// Builds a new instance carrying ID, Nome and both visibility flags, so changing the
        /// copy's flags leaves the original unchanged.
        /// </summary>
        public override Entidade Clone()
        {
            return new ClienteCampo1
            {
                ID = this.ID,
                Nome = this.Nome,
                Visivel = this.Visivel,
                VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
            };
        }
    }
}
