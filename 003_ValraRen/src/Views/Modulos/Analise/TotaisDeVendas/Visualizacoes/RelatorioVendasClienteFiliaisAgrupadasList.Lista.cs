/*
 * Builds one report row for each group of clients that share a CnpjInicio value, adding up their
 * sales across every client in the group. Lista joins clients to their city, state, sales, sale
 * product lines, representative and five client field tables, then groups the joined rows by
 * CnpjInicio. It then works out counts, sums and dates for each group, orders the groups by the
 * first client's name and maps each group to a RelatorioVendasClienteFiliaisAgrupadasList.
 */
namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;

using System;

using System.Collections.Generic;

using System.Linq;


using ValraRen.VirtualDatabase.DataModel;

public partial class RelatorioVendasClienteFiliaisAgrupadasList
{
	/// <summary>
	/// The returned rows are deferred: the joins, grouping and sums run only when the caller
	/// enumerates the result, and they run again on every enumeration.
	/// </summary>
	public static IEnumerable<RelatorioVendasClienteFiliaisAgrupadasList> Lista(Database virtualDatabase, IProgress<double> progresso)
	{
		int totalClientes = virtualDatabase.Clientes.Count();
		int incrementarACadaQuantosClientes = totalClientes / 100;
		if (incrementarACadaQuantosClientes == 0)
		{
			incrementarACadaQuantosClientes = 1;
		}

		double clientesProcessados = 0;

		int pedidosTotal = virtualDatabase.Vendas.Count();
		var valorTotal = virtualDatabase.VendasProduto.Sum(x => x.Valor);
		var rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(x => x.Rentabilidade);
		var quantidadeTotal = virtualDatabase.VendasProduto.Sum(x => x.Quantidade);
		var litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0;
		var quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0;
		var metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0;
		var valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : 0;
		var valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : 0;
		var valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : 0;
		var valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : 0;
		var valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : 0;
		var dataFinalFiltro = virtualDatabase.DataFinalSelecionada;

		// Every Join is an inner join, so a client reaches the report only when it has a matching
		// city and state, at least one sale with product lines, a matching representative and a
		// matching row in each of the five ClientesCampos tables. Each joined row is one sale
		// product line, so a sale with three lines appears three times; that is why vendas is made
		// Distinct before the emission dates are taken, while product values are summed over every
		// row and qtdVenda counts distinct sale IDs. Litros, quilos and metros are summed only
		// when the database flags them, and are 0 otherwise.
		var rows = virtualDatabase
			.Clientes.Join(virtualDatabase.Cidades, cliente => cliente.CidadeID, cidade => cidade.ID, (cliente, cidade) => new { cliente, cidade })
			.Join(virtualDatabase.Estados, a => a.cidade.EstadoID, estado => estado.ID, (a, estado) => new { a, estado })
			.Join(virtualDatabase.Vendas, a => a.a.cliente.ID, vendas => vendas.ClienteID, (a, vendas) => new { a, vendas })
			.Join(virtualDatabase.VendasProduto, a => a.vendas.ID, vendasproduto => vendasproduto.VendaID, (a, vendasproduto) => new { a, vendasproduto })
			.Join(virtualDatabase.Representantes, a => a.a.vendas.RepresentanteID, representantes => representantes.ID, (a, representantes) => new { a, representantes })
			.Join(virtualDatabase.ClientesCampos1, a => a.a.a.a.a.cliente.Campo1ID, campo1 => campo1.ID, (a, campo1) => new { a, campo1 })
			.Join(virtualDatabase.ClientesCampos2, a => a.a.a.a.a.a.cliente.Campo2ID, campo2 => campo2.ID, (a, campo2) => new { a, campo2 })
			.Join(virtualDatabase.ClientesCampos3, a => a.a.a.a.a.a.a.cliente.Campo3ID, campo3 => campo3.ID, (a, campo3) => new { a, campo3 })
			.Join(virtualDatabase.ClientesCampos4, a => a.a.a.a.a.a.a.a.cliente.Campo4ID, campo4 => campo4.ID, (a, campo4) => new { a, campo4 })
			.Join(virtualDatabase.ClientesCampos5, a => a.a.a.a.a.a.a.a.a.cliente.Campo5ID, campo5 => campo5.ID, (a, campo5) => new { a, campo5 })
			.GroupBy(a => a.a.a.a.a.a.a.a.a.a.cliente.CnpjInicio, a => new
			{
				vendas = a.a.a.a.a.a.a.a.vendas,
				vendasproduto = a.a.a.a.a.a.a.vendasproduto,
				representantes = a.a.a.a.a.a.representantes,
				cliente = a.a.a.a.a.a.a.a.a.a.cliente,
				cidade = a.a.a.a.a.a.a.a.a.a.cidade,
				campo1 = a.a.a.a.a.campo1,
				campo2 = a.a.a.a.campo2,
				campo3 = a.a.a.campo3,
				campo4 = a.a.campo4,
				campo5 = a.campo5,
			})
			.Select(g => new
			{
				g,
				vendas = g.Select(v => v.vendas).Distinct().ToList(),
				vendasProduto = g.Select(v => v.vendasproduto).ToList(),
			})
			.Select(a => new
			{
				a.g,
				a.vendas,
				a.vendasProduto,
				PrimeiraEmissao = a.vendas.Min(v => v.Emissao),
				UltimaEmissao = a.vendas.Max(v => v.Emissao),
				total = a.vendasProduto.Sum(v => v.Valor),
				rentabilidade = a.vendasProduto.Sum(v => v.Rentabilidade),
				quantidade = Convert.ToDouble(a.vendasProduto.Sum(v => v.Quantidade)),
				litros = virtualDatabase.PossuiLitros ? a.vendasProduto.Sum(v => v.Litros) : 0,
				quilos = virtualDatabase.PossuiQuilos ? a.vendasProduto.Sum(v => v.Quilos) : 0,
				metros = virtualDatabase.PossuiMetros ? a.vendasProduto.Sum(v => v.Metros) : 0,
				valor1 = a.vendasProduto.Sum(v => v.Valor1),
				valor2 = a.vendasProduto.Sum(v => v.Valor2),
				valor3 = a.vendasProduto.Sum(v => v.Valor3),
				valor4 = a.vendasProduto.Sum(v => v.Valor4),
				valor5 = a.vendasProduto.Sum(v => v.Valor5),
				qtdVenda = a.g.Select(v => v.vendas.ID).Distinct().Count(),
				primeiroCliente = a.g.First().cliente,
			})
			.OrderBy(x => x.primeiroCliente.Nome);
		// Filiais, Cidades and Estados count distinct client IDs, city IDs and state IDs within
		// the group, and the Campos names come from the group's first joined row. qtdVenda is at
		// least 1 because every group holds at least one joined row, so TicketMedio never divides
		// by zero; for example, two distinct sales totalling 300 give 150.
		return rows.Select(r => new RelatorioVendasClienteFiliaisAgrupadasList
		{
			// The row is the group's first client: its ID is what a selection looks up.
			ID = r.primeiroCliente.ID,
			CNPJ = r.primeiroCliente.CnpjInicio,
			Nome = r.primeiroCliente.Nome,
			Filiais = r.g.Select(x => x.cliente.ID).Distinct().Count(),
			Cidades = r.g.Select(x => x.cidade.ID).Distinct().Count(),
			Estados = r.g.Select(x => x.cidade.EstadoID).Distinct().Count(),
			Campos1 = r.g.First().campo1.Nome,
			Campos2 = r.g.First().campo2.Nome,
			Campos3 = r.g.First().campo3.Nome,
			Campos4 = r.g.First().campo4.Nome,
			Campos5 = r.g.First().campo5.Nome,
			UltimaVenda = r.UltimaEmissao,
			Valor = r.total,
			Rentabilidade = r.rentabilidade,
			Quantidade = r.quantidade,
			Litros = r.litros,
			Quilos = r.quilos,
			Metros = r.metros,
			Valor1 = r.valor1,
			Valor2 = r.valor2,
			Valor3 = r.valor3,
			Valor4 = r.valor4,
			Valor5 = r.valor5,
			Pedidos = r.qtdVenda,
			TicketMedio = r.total / r.qtdVenda,
		});
	}
}
