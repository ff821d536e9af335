using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ValraRen.VirtualDatabase.DataModel;

public class Estado : Entidade
{
    public override eTipo Tipo => eTipo.Estado;

    /// <summary>
    /// Returns the database's filtered state collection; ListaTodos below returns the unfiltered
    /// one.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.Estados;
    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodosEstados;

    /// <summary>
    /// Task.Run only builds the query expression, which is deferred, so the joins actually execute
    /// when the caller enumerates the result. Each row carries a new Estado holding just ID and
    /// Nome, so its Visivel flags keep their defaults.
    /// </summary>
    public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
        => await Task.Run(() => from vendasProdutos in apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto
                                join vendas in apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas on vendasProdutos.VendaID equals vendas.ID
                                join clientes in apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes on vendas.ClienteID equals clientes.ID
                                join cidades in apenasFiltrados ? virtualDatabase.Cidades : virtualDatabase.TodasCidades on clientes.CidadeID equals cidades.ID
                                join estados in apenasFiltrados ? virtualDatabase.Estados : virtualDatabase.TodosEstados on cidades.EstadoID equals estados.ID
                                select new EntidadeVendaProduto { Entidade = new Estado { ID = estados.ID, Nome = estados.Nome }, VendaProduto = vendasProdutos });

    /// <summary>
    /// Same join chain as the overload above, plus an inclusive filter on the sale's Emissao date.
    /// For example, inicio = fim keeps only that single day's sales. If inicio is later than fim,
    /// no row passes.
    /// </summary>
    public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
     => await Task.Run(() => from vendasProdutos in apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto
                             join vendas in apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas on vendasProdutos.VendaID equals vendas.ID
                             join clientes in apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes on vendas.ClienteID equals clientes.ID
                             join cidades in apenasFiltrados ? virtualDatabase.Cidades : virtualDatabase.TodasCidades on clientes.CidadeID equals cidades.ID
                             join estados in apenasFiltrados ? virtualDatabase.Estados : virtualDatabase.TodosEstados on cidades.EstadoID equals estados.ID
                             where vendas.Emissao >= inicio && vendas.Emissao <= fim
                             select new EntidadeVendaProduto { Entidade = new Estado { ID = estados.ID, Nome = estados.Nome }, VendaProduto = vendasProdutos });

    /// <summary>
    /// Starts from the states and joins the caller's own vendas and vendasProdutos lists instead of
    /// the database's sales. A sale or item that appears twice in those lists yields repeated rows.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase,
                                                                        List<Venda> vendas,
                                                                        List<VendaProduto> vendasProdutos,
                                                                        bool apenasFiltrados) => from estado in apenasFiltrados ? virtualDatabase.Estados : virtualDatabase.TodosEstados
                                                                                                 join cidade in apenasFiltrados ? virtualDatabase.Cidades : virtualDatabase.TodasCidades on estado.ID equals cidade.EstadoID
                                                                                                 join cliente in apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes on cidade.ID equals cliente.CidadeID
                                                                                                 join venda in vendas on cliente.ID equals venda.ClienteID
                                                                                                 join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                                                                                                 select new EntidadeVendaProduto
                                                                                                 {
                                                                                                     // Unlike the async overloads, this passes the
                                                                                                     // database's own Estado instance, not a trimmed
                                                                                                     // copy, so it keeps its Visivel flags.
                                                                                                     Entidade = estado,
                                                                                                     VendaProduto = vendaProduto
                                                                                                 };

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto) => (from vendaProdutos in vendasProduto
                                                                                                                     join vendas in virtualDatabase.TodasVendas on vendaProdutos.VendaID equals vendas.ID
                                                                                                                     join clientes in virtualDatabase.TodosClientes on vendas.ClienteID equals clientes.ID
                                                                                                                     join cidades in virtualDatabase.TodasCidades on clientes.CidadeID equals cidades.ID
                                                                                                                     join estados in virtualDatabase.TodosEstados on cidades.EstadoID equals estados.ID
                                                                                                                     select estados).Distinct();

    /// <summary>
    /// Copies ID, Nome and both visibility flags into a fresh Estado, so a change to the clone's
    /// flags leaves this instance unchanged.
    /// </summary>
    public override Entidade Clone() => new Estado
    {
        ID = this.ID,
        Nome = this.Nome,
        Visivel = this.Visivel,
        VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
    };

    /// <summary>
    /// Reaches states from the given sales through clients and cities in the full collections. The
    /// result is deduplicated the same way as in the other overload.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas) => (from ve in vendas
                                                                                                                                    join c in virtualDatabase.TodosClientes on ve.ClienteID equals c.ID
                                                                                                                                    join ci in virtualDatabase.TodasCidades on c.CidadeID equals ci.ID
                                                                                                                                    join e in virtualDatabase.TodosEstados on ci.EstadoID equals e.ID
                                                                                                                                    select e).Distinct();
}
