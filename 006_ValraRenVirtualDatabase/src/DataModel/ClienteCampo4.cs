/*
 * Maps each sale product line to the fourth customer field record by chaining LINQ inner joins:
 * product line to sale by VendaID, sale to customer by ClienteID, and customer to field record by
 * Campo4ID. In most methods, apenasFiltrados chooses between the filtered and the full collections
 * on Database. The async overloads wrap that chain in Task.Run. The Lista overloads return each
 * distinct field record reached from given product lines or sales.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class ClienteCampo4 : Entidade
{
	public override eTipo Tipo => eTipo.Cliente_Campo_4;

	public override IEnumerable<Entidade> Lista(Database virtualDatabase)
		=> virtualDatabase.ClientesCampos4;

	public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
		=> virtualDatabase.TodosClientesCampos4;

	/// <summary>
	/// These are inner joins, so a product line is dropped when its sale, customer or field record
	/// is missing from the chosen collections. Each result holds a new ClienteCampo4 with only ID
	/// and Nome set. Task.Run only builds the deferred query, so the joins actually run later, when
	/// the caller enumerates the result.
	/// </summary>
	public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
	{
		return await Task.Run(() =>
		{
			var vendasProdutos = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
			var vendas = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;
			var ligacaoVendasProdutosEhVendas = vendasProdutos.Join(vendas, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID,
					(vendasProdutos, vendas) => new { vendasProdutos, vendas });
			var clientes = apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes;
			var ligacaoVendasProdutosEhVendasEhClientes = ligacaoVendasProdutosEhVendas.Join(clientes, a => a.vendas.ClienteID, clientes => clientes.ID,
					(a, clientes) => new { a.vendasProdutos, a.vendas, clientes });
			var ligacaoCamposEhClientes = apenasFiltrados ? virtualDatabase.ClientesCampos4 : virtualDatabase.TodosClientesCampos4;
			return ligacaoVendasProdutosEhVendasEhClientes.Join(ligacaoCamposEhClientes, a => a.clientes.Campo4ID, campos4 => campos4.ID, (a, campos4) =>
				new
				{
					vendasLigacoesEhCliente = a,
					campos4
				}).Select(a => new EntidadeVendaProduto { Entidade = new ClienteCampo4 { ID = a.campos4.ID, Nome = a.campos4.Nome }, VendaProduto = a.vendasLigacoesEhCliente.vendasProdutos });
		});
	}

	/// <summary>
	/// Like the overload above, but it keeps only lines whose sale Emissao is between inicio and
	/// fim, inclusive at both ends. With inicio equal to fim, a single day is selected. The doubled
	/// vendasLigacoesEhCliente path is needed because each join's anonymous type wraps the previous
	/// one.
	/// </summary>
	public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
	{
		return await Task.Run(() =>
		{
			var vendasProdutos = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
			var vendas = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;
			var ligacaoVendasProdutosEhVendas = vendasProdutos.Join(vendas, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID,
					(vendasProdutos, vendas) => new { vendasProdutos, vendas });
			var clientes = apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes;
			var ligacaoVendasProdutosEhVendasEhClientes = ligacaoVendasProdutosEhVendas.Join(clientes, a => a.vendas.ClienteID, clientes => clientes.ID,
					(a, clientes) => new { vendasLigacoesEhCliente = a, clientes });
			var ligacaoCamposEhClientes = apenasFiltrados ? virtualDatabase.ClientesCampos4 : virtualDatabase.TodosClientesCampos4;
			return ligacaoVendasProdutosEhVendasEhClientes.Join(ligacaoCamposEhClientes, a => a.clientes.Campo4ID, campos4 => campos4.ID, (a, campos4) => new
			{
				vendasLigacoesEhCliente = a,
				campos4
			}).Where(a => a.vendasLigacoesEhCliente.vendasLigacoesEhCliente.vendas.Emissao >= inicio && a.vendasLigacoesEhCliente.vendasLigacoesEhCliente.vendas.Emissao <= fim)
			.Select(a => new EntidadeVendaProduto { Entidade = new ClienteCampo4 { ID = a.campos4.ID, Nome = a.campos4.Nome }, VendaProduto = a.vendasLigacoesEhCliente.vendasLigacoesEhCliente.vendasProdutos });
		});
	}
	/// <summary>
	/// The same chain runs in reverse order, starting from the field records. Sales and product
	/// lines come from the lists passed in, so apenasFiltrados affects only field records and
	/// customers. Entidade is the field record instance from the database, not a new copy.
	/// </summary>
	public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
	{
		var clientesCampos4 = apenasFiltrados ? virtualDatabase.ClientesCampos4 : virtualDatabase.TodosClientesCampos4;
		var clientes = apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes;
		return clientesCampos4.Join(clientes, clienteCampo4 => clienteCampo4.ID, cliente => cliente.Campo4ID, (clienteCampo4, cliente) => new { clienteCampo4, cliente })
			.Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.clienteCampo4, venda })
			.Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new EntidadeVendaProduto { Entidade = a.clienteCampo4, VendaProduto = vendaProduto });
	}

	/// <summary>
	/// This overload always uses the full collections, whatever the filter state. Distinct
	/// collapses repeats, because several product lines can lead to the same field record.
	/// </summary>
	public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
	{
		return vendasProduto.Join(virtualDatabase.TodasVendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new { vendaProduto, venda })
			.Join(virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente }).Join(virtualDatabase.TodosClientesCampos4, a => a.cliente.Campo4ID, campo4 => campo4.ID, (a, campo4) => campo4).Distinct();
	}

	/// <summary>
	/// Copies ID, Nome and both visibility flags into a new instance.
	/// </summary>
	override public Entidade Clone()
		=> new ClienteCampo4() { ID = ID, Nome = Nome, Visivel = Visivel, VisivelForaDoPeriodo = VisivelForaDoPeriodo };

	/// <summary>
	/// Starts from the given sales and reaches field records through the full customer and field
	/// collections. Distinct then removes repeats when several sales share a field record.
	/// </summary>
	override public IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
	{
		return vendas.Join(virtualDatabase.TodosClientes, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new { venda, cliente })
			.Join(virtualDatabase.TodosClientesCampos4, a => a.cliente.Campo4ID, campo4 => campo4.ID, (a, campo4) => campo4).Distinct();
	}
}
