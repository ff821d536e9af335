/*
 * Builds a flat per-line sales listing by joining each sold product line with its sale, client,
 * product, channel, Coringa, branch, region and segment. The static Lista method first sums each
 * measure over every product line. It then projects each joined row into a
 * RelatorioVendasNotaItemList that carries the raw values, each value's share of its total as a
 * percentage, and a derived margin and average price. Measures whose Possui flag on the database
 * is false come out as zero, with a zero share. Rows are ordered by invoice number.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
	/// <summary>
	/// One row per sold product line, immutable except for Visivel, so a view can hide rows without
	/// rebuilding the list.
	/// </summary>
	public class RelatorioVendasNotaItemList
	{
		public int VendaID { get; init; }
		public string Nota { get; init; } = string.Empty;
		public string Produto { get; init; } = string.Empty;
		public string Filial { get; init; } = string.Empty;
		public string Regiao { get; init; } = string.Empty;
		public string Canal { get; init; } = string.Empty;
		public string Segmento { get; init; } = string.Empty;
		public string Cliente { get; init; } = string.Empty;
		public string Coringa { get; init; } = string.Empty;
		public decimal Valor { get; init; }
		/// <summary>
		/// Share of Valor in the sum over all product lines, in percent: a Valor of 250 against a
		/// total of 1000 gives 25. It is zero when the total is zero, and every other Percentual
		/// field follows the same rule against its own total.
		/// </summary>
		public float ValorPercentual { get; init; }
		public decimal Rentabilidade { get; init; }
		public float RentabilidadePercentual { get; init; }
		public double Quantidade { get; init; }
		public float QuantidadePercentual { get; init; }
		public double Litros { get; init; }
		public float LitrosPercentual { get; init; }
		public double Quilos { get; init; }
		public float QuilosPercentual { get; init; }
		public double Metros { get; init; }
		public float MetrosPercentual { get; init; }
		/// <summary>
		/// Valor1 to Valor5, like Litros, Quilos and Metros, are zero whenever the matching Possui
		/// flag on the database is false.
		/// </summary>
		public decimal Valor1 { get; init; }
		public float Valor1Percentual { get; init; }
		public decimal Valor2 { get; init; }
		public float Valor2Percentual { get; init; }
		public decimal Valor3 { get; init; }
		public float Valor3Percentual { get; init; }
		public decimal Valor4 { get; init; }
		public float Valor4Percentual { get; init; }
		public decimal Valor5 { get; init; }
		public float Valor5Percentual { get; init; }
		/// <summary>
		/// Valor divided by Quantidade, or zero when Quantidade is zero: a Valor of 100 over 4
		/// units gives 25.
		/// </summary>
		public decimal PrecoMedioProduto { get; init; }
		/// <summary>
		/// A ratio, not a percent: a Rentabilidade of 30 on a Valor of 120 gives 0.25. It is zero
		/// when Valor is zero.
		/// </summary>
		public float Margem { get; init; }
		public DateOnly Emissao { get; init; }
		/// <summary>
		/// Starts true for every row and is the only property that can be set after construction.
		/// </summary>
		public bool Visivel { get; set; } = true;
		/// <summary>
		/// A negative quantity marks the line as a return; a zero quantity does not.
		/// </summary>
		public bool Devolucao => this.Quantidade < 0;


		/// <summary>
		/// Calcula os percentuais baseados no total.
		/// Retorna uma lista de itens para processamento futuro.
		/// </summary>
		/// <param name="virtualDatabase">Base de dados virtual dos faturamentos</param>
		/// <param name="progresso">Métrica de progresso a ser atualizada conforme processamento</param>
		public static IEnumerable<RelatorioVendasNotaItemList> Lista(Database virtualDatabase, IProgress<double> progresso)
		{
			int totalItens = virtualDatabase.VendasProduto.Count();
			int incrementarACadaQuantosItens = totalItens / 100;
			if (incrementarACadaQuantosItens == 0)
			{
				incrementarACadaQuantosItens = 1;
			}
			double itensProcessados = 0;

			// Totals are computed eagerly over every product line, before the joins. A line that a
			// join later drops for lack of a match still counts in the denominators, so the shares
			// of the listed rows need not sum to 100. Each Sum enumerates VendasProduto
			// separately.
			decimal valorTotal = virtualDatabase.VendasProduto.Sum(v => v.Valor);
			decimal rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
			double quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
			// When the flag is false, the total stays zero and is never summed. The projection
			// checks the same flag, so that zero total is never used as a divisor.
			double litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0;
			double quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0;
			double metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0;
			decimal valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : 0;
			decimal valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : 0;
			decimal valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : 0;
			decimal valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : 0;
			decimal valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : 0;

			// Each Join is an inner join, so a product line appears once for each matching row in
			// every lookup: a missing ID drops it and a duplicated ID repeats it. Each step wraps
			// the previous result in a new anonymous pair, which is why the later selectors reach
			// the sale through a chain of "a" members. The query is deferred and runs against the
			// database collections each time the result is enumerated, while the totals above stay
			// fixed from the call. OrderBy sorts by Nota and keeps the join order for ties.
			return virtualDatabase.VendasProduto.Join(virtualDatabase.Vendas, vendasProduto => vendasProduto.VendaID, vendas => vendas.ID, (vendasProduto, vendas) => new
			{
				vendasProduto,
				vendas
			})
			.Join(virtualDatabase.Clientes, a => a.vendas.ClienteID, clientes => clientes.ID, (a, clientes) => new
			{
				a,
				clientes
			})
			.Join(virtualDatabase.Produtos, a => a.a.vendasProduto.ProdutoID, produtos => produtos.ID, (a, produtos) => new
			{
				a,
				produtos
			})
			.Join(virtualDatabase.Canais, a => a.a.a.vendas.CanalID, canais => canais.ID, (a, canais) => new
			{
				a,
				canais
			})
			.Join(virtualDatabase.Coringas, a => a.a.a.a.vendas.CoringaID, coringas => coringas.ID, (a, coringas) => new
			{
				a,
				coringas
			})
			.Join(virtualDatabase.Filiais, a => a.a.a.a.a.vendas.FilialID, filiais => filiais.ID, (a, filiais) => new
			{
				a,
				filiais
			})
			.Join(virtualDatabase.Regioes, a => a.a.a.a.a.a.vendas.RegiaoID, regioes => regioes.ID, (a, regioes) => new
			{
				a,
				regioes
			})
			.Join(virtualDatabase.Segmentos, a => a.a.a.a.a.a.a.vendas.SegmentoID, segmentos => segmentos.ID, (a, segmentos) => new
			{
				a,
				segmentos
			})
			.OrderBy(a => a.a.a.a.a.a.a.a.vendas.Nota)
			.Select(a => new RelatorioVendasNotaItemList
			{
				VendaID = a.a.a.a.a.a.a.a.vendasProduto.VendaID,
				Nota = a.a.a.a.a.a.a.a.vendas.Nota,
				Emissao = a.a.a.a.a.a.a.a.vendas.Emissao,
				Produto = a.a.a.a.a.a.produtos.Nome,
				Filial = a.a.a.filiais.Nome,
				Regiao = a.a.regioes.Nome,
				Canal = a.a.a.a.a.canais.Nome,
				Segmento = a.segmentos.Nome,
				Cliente = a.a.a.a.a.a.a.clientes.Nome,
				Coringa = a.a.a.a.coringas.Nome,
				Valor = a.a.a.a.a.a.a.a.vendasProduto.Valor,
				ValorPercentual = valorTotal == 0 ? 0 : (float)(a.a.a.a.a.a.a.a.vendasProduto.Valor / valorTotal) * 100f,
				Rentabilidade = a.a.a.a.a.a.a.a.vendasProduto.Rentabilidade,
				// Margin and average price of the line, as the view's totals compute them.
				Margem = a.a.a.a.a.a.a.a.vendasProduto.Valor == 0 ? 0 : (float)(a.a.a.a.a.a.a.a.vendasProduto.Rentabilidade / a.a.a.a.a.a.a.a.vendasProduto.Valor),
				PrecoMedioProduto = a.a.a.a.a.a.a.a.vendasProduto.Quantidade == 0 ? 0 : a.a.a.a.a.a.a.a.vendasProduto.Valor / (decimal)a.a.a.a.a.a.a.a.vendasProduto.Quantidade,
				RentabilidadePercentual = rentabilidadeTotal == 0 ? 0 : (float)(a.a.a.a.a.a.a.a.vendasProduto.Rentabilidade / rentabilidadeTotal) * 100f,
				Quantidade = a.a.a.a.a.a.a.a.vendasProduto.Quantidade,
				QuantidadePercentual = quantidadeTotal == 0 ? 0 : ((float)a.a.a.a.a.a.a.a.vendasProduto.Quantidade / (float)quantidadeTotal) * 100f,
				Litros = virtualDatabase.PossuiLitros ? a.a.a.a.a.a.a.a.vendasProduto.Litros : 0,
				LitrosPercentual = virtualDatabase.PossuiLitros && litrosTotal != 0 ? (float)(a.a.a.a.a.a.a.a.vendasProduto.Litros / litrosTotal) * 100f : 0,
				Quilos = virtualDatabase.PossuiQuilos ? a.a.a.a.a.a.a.a.vendasProduto.Quilos : 0,
				QuilosPercentual = virtualDatabase.PossuiQuilos && quilosTotal != 0 ? (float)(a.a.a.a.a.a.a.a.vendasProduto.Quilos / quilosTotal) * 100f : 0,
				Metros = virtualDatabase.PossuiMetros ? a.a.a.a.a.a.a.a.vendasProduto.Metros : 0,
				MetrosPercentual = virtualDatabase.PossuiMetros && metrosTotal != 0 ? (float)(a.a.a.a.a.a.a.a.vendasProduto.Metros / metrosTotal) * 100f : 0,
				Valor1 = virtualDatabase.PossuiValor1 ? a.a.a.a.a.a.a.a.vendasProduto.Valor1 : 0,
				Valor1Percentual = virtualDatabase.PossuiValor1 && valor1Total != 0 ? (float)(a.a.a.a.a.a.a.a.vendasProduto.Valor1 / valor1Total) * 100f : 0,
				Valor2 = virtualDatabase.PossuiValor2 ? a.a.a.a.a.a.a.a.vendasProduto.Valor2 : 0,
				Valor2Percentual = virtualDatabase.PossuiValor2 && valor2Total != 0 ? (float)(a.a.a.a.a.a.a.a.vendasProduto.Valor2 / valor2Total) * 100f : 0,
				Valor3 = virtualDatabase.PossuiValor3 ? a.a.a.a.a.a.a.a.vendasProduto.Valor3 : 0,
				Valor3Percentual = virtualDatabase.PossuiValor3 && valor3Total != 0 ? (float)(a.a.a.a.a.a.a.a.vendasProduto.Valor3 / valor3Total) * 100f : 0,
				Valor4 = virtualDatabase.PossuiValor4 ? a.a.a.a.a.a.a.a.vendasProduto.Valor4 : 0,
				Valor4Percentual = virtualDatabase.PossuiValor4 && valor4Total != 0 ? (float)(a.a.a.a.a.a.a.a.vendasProduto.Valor4 / valor4Total) * 100f : 0,
				Valor5 = virtualDatabase.PossuiValor5 ? a.a.a.a.a.a.a.a.vendasProduto.Valor5 : 0,
				Valor5Percentual = virtualDatabase.PossuiValor5 && valor5Total != 0 ? (float)(a.a.a.a.a.a.a.a.vendasProduto.Valor5 / valor5Total) * 100f : 0,
			});
		}
	}
}
