/*
 * Builds a per-city sales activity report from the in-memory database. Each row is one combination
 * of city, state, activity type and status, holding sums, distinct counts, sale dates and shares
 * of whole-database totals. Lista computes the global totals right away and filters the city-type
 * pairs to the selected types. It then returns a deferred LINQ chain that joins cities, clients,
 * sales, sale items, states, those pairs and representatives, groups the joined rows and projects
 * each group into a row, ordered by last sale date.
 */
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes;

/// <summary>
/// One report row. Each numeric figure is paired with a Percentual field that holds a fraction
/// between 0 and 1 of the matching total over the whole database, not a value multiplied by 100.
/// </summary>
public class RelatorioAtividadeCidadeList
{
    public int CidadeID { get; set; }
    [PesquisavelNaView] public string CidadeNome { get; set; } = string.Empty;
    [PesquisavelNaView] public string Estado { get; set; } = string.Empty;
    public eTipoAtividade Tipo { get; set; }
    /// <summary>
    /// Computed on every read from Tipo, so it always follows the current Tipo value.
    /// </summary>
    [PesquisavelNaView] public string DescricaoTipo => Tipo.GetDescricaoFeminino();
    /// <summary>
    /// Comes from the Status of the matched city-type pair, so one city can produce separate rows
    /// per status.
    /// </summary>
    public string Status { get; set; } = string.Empty;
    /// <summary>
    /// Distinct representative names from the group's sales, sorted and joined with ", ".
    /// </summary>
    [PesquisavelNaView] public string Representantes { get; set; } = string.Empty;
    public int Clientes { get; set; }
    /// <summary>
    /// Example: 5 distinct clients in the row against 200 clients in the database gives 0.025.
    /// </summary>
    public float ClientesPercentual { get; set; }
    /// <summary>
    /// Sums every sale item dated on the latest sale date, so two sales on that day worth 10 and 15
    /// give 25.
    /// </summary>
    public decimal ValorUltimaVenda { get; set; }
    /// <summary>
    /// Today's day number minus the last sale's day number; a last sale three days ago gives 3.
    /// </summary>
    public int DiasSemVendas { get; set; }
    public DateOnly UltimaVenda { get; set; }
    public DateOnly PrimeiraVenda { get; set; }
    public decimal ValorTotal { get; set; }
    public float ValorPercentual { get; set; }
    public decimal Rentabilidade { get; set; }
    public float RentabilidadePercentual { get; set; }
    public double Quantidade { get; set; }
    public float QuantidadePercentual { get; set; }
    public double Litros { get; set; }
    public float LitrosPercentual { get; set; }
    public double Quilos { get; set; }
    public float QuilosPercentual { get; set; }
    public double Metros { get; set; }
    public float MetrosPercentual { get; set; }
    public decimal Valor1 { get; set; }
    public float Valor1Percentual { get; set; }
    public decimal Valor2 { get; set; }
    public float Valor2Percentual { get; set; }
    public decimal Valor3 { get; set; }
    public float Valor3Percentual { get; set; }
    public decimal Valor4 { get; set; }
    public float Valor4Percentual { get; set; }
    public decimal Valor5 { get; set; }
    public float Valor5Percentual { get; set; }
    public int Pedidos { get; set; }
    public float PedidosPercentual { get; set; }
    /// <summary>
    /// Rentabilidade divided by ValorTotal, computed in float.
    /// </summary>
    public float Margem { get; set; }
    /// <summary>
    /// ValorTotal divided by the number of distinct sales; 300 over 3 sales gives 100.
    /// </summary>
    public decimal TicketMedio { get; set; }
    public decimal PrecoMedioProduto { get; set; }
    /// <summary>
    /// Days from first to last sale; a city whose sales all fall on one day gives 0.
    /// </summary>
    public int TempoDeVida { get; set; }
    /// <summary>
    /// Lista never assigns it, so rows it returns start as false.
    /// </summary>
    public bool Visivel { get; set; }

    /// <summary>
    /// The returned sequence is lazy: the joins and grouping run only when the caller enumerates
    /// it, and they run again on each enumeration. The totals below are already fixed by then.
    /// </summary>
    public static IEnumerable<RelatorioAtividadeCidadeList> Lista(Database virtualDatabase, eTipoAtividade[] tiposSelecionados, List<ElementoTipoAtividade> cidadesTipos, bool calculaPercentual, IProgress<double> progresso)
    {
        var totalCidades = virtualDatabase.Cidades.Count();
        // Integer step of about one percent of the cities, so 250 cities give 2. Fewer than 100
        // cities give 0, which the next line raises to 1.
        var incrementarACadaQuantosCidades = totalCidades / 100;
        if (incrementarACadaQuantosCidades == 0) incrementarACadaQuantosCidades = 1;
        double cidadesProcessadas = 0;

        // Keeps only the city-type pairs whose type was selected. An empty selection leaves no
        // pairs, and the inner join below then yields no rows.
        var cidadesTiposSelecionados = cidadesTipos.Where(tipo => tiposSelecionados.Contains(tipo.TipoAtividade)).ToList();

        // Each total is 0 when the database lacks that measure. Zero totals make the query skip
        // the group sums and report 0 percent. The totals cover every sale item, sale and client,
        // not just the selected types, so a row's share is relative to the whole database.
        var valorTotal = virtualDatabase.PossuiValor ? virtualDatabase.VendasProduto.Sum(v => v.Valor) : default;
        var rentabilidadeTotal = virtualDatabase.PossuiRentabilidade ? virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade) : default;
        // Quantity, order and client totals are computed without a flag check.
        var quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
        var quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : default;
        var litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : default;
        var metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : default;
        var valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : default;
        var valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : default;
        var valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : default;
        var valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : default;
        var valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : default;
        var pedidosTotal = virtualDatabase.Vendas.Count();
        var clientesTotal = virtualDatabase.Clientes.Count();

        // Every Join is an inner join. Cities without clients, clients without sales, sales
        // without items, cities with no selected pair and sales whose representative is not found
        // all drop out. A city matched by several selected pairs repeats its rows once per pair,
        // and grouping by type and status separates them again. The stepwise Selects first find
        // first and last sale dates, then sum measures only when their total is nonzero. They then
        // count distinct sale and client IDs, because joined rows repeat per sale item.
        return virtualDatabase.Cidades
            .Join(virtualDatabase.Clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
            .Join(virtualDatabase.Vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a, venda })
            .Join(virtualDatabase.VendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
            .Join(virtualDatabase.Estados, a => a.a.a.cidade.EstadoID, estado => estado.ID, (a, estado) => new { a, estado })
            .Join(cidadesTiposSelecionados, a => a.a.a.a.cidade.ID, tipo => tipo.ElementoID, (a, tipo) => new { a, tipo })
            .Join(virtualDatabase.Representantes, a => a.a.a.a.venda.RepresentanteID, representante => representante.ID, (a, representante) => new { a, representante })
            .GroupBy(a => new { a.a.a.a.a.a.cidade.ID, a.a.a.a.a.a.cidade.Nome, Estado = a.a.a.estado.Nome, a.a.tipo.TipoAtividade, a.a.tipo.Status },
                     a => new { a.a.a.a.vendaProduto, a.a.a.a.a.a.cliente, a.a.a.a.a.venda, a.representante })
            .Select(g => new { g.Key, Itens = g, UltimaVenda = g.Max(v => v.venda.Emissao), PrimeiraVenda = g.Min(v => v.venda.Emissao), VendasProduto = g.Select(v => v.vendaProduto).ToList() })
            .Select(g => new { g.Key, g.Itens, g.UltimaVenda, g.PrimeiraVenda, g.VendasProduto, SomaValor = g.VendasProduto.Sum(v => v.Valor), SomaRentabilidade = g.VendasProduto.Sum(v => v.Rentabilidade), SomaQuantidade = g.VendasProduto.Sum(v => v.Quantidade) })
            .Select(g => new { g.Key, g.Itens, g.UltimaVenda, g.PrimeiraVenda, g.SomaValor, g.SomaRentabilidade, g.SomaQuantidade, SomaQuilos = quilosTotal == 0 ? 0 : g.VendasProduto.Sum(v => v.Quilos), SomaLitros = litrosTotal == 0 ? 0 : g.VendasProduto.Sum(v => v.Litros), SomaMetros = metrosTotal == 0 ? 0 : g.VendasProduto.Sum(v => v.Metros), SomaValor1 = valor1Total == 0 ? 0 : g.VendasProduto.Sum(v => v.Valor1), SomaValor2 = valor2Total == 0 ? 0 : g.VendasProduto.Sum(v => v.Valor2), SomaValor3 = valor3Total == 0 ? 0 : g.VendasProduto.Sum(v => v.Valor3), SomaValor4 = valor4Total == 0 ? 0 : g.VendasProduto.Sum(v => v.Valor4), SomaValor5 = valor5Total == 0 ? 0 : g.VendasProduto.Sum(v => v.Valor5) })
            .Select(g => new { g.Key, g.Itens, g.UltimaVenda, g.PrimeiraVenda, ContagemVendas = g.Itens.Select(v => v.venda.ID).Distinct().Count(), ContagemClientes = g.Itens.Select(v => v.cliente.ID).Distinct().Count(), g.SomaValor, g.SomaRentabilidade, g.SomaQuantidade, g.SomaQuilos, g.SomaLitros, g.SomaMetros, g.SomaValor1, g.SomaValor2, g.SomaValor3, g.SomaValor4, g.SomaValor5 })
            .Select(g => new RelatorioAtividadeCidadeList
            {
                CidadeID = g.Key.ID,
                CidadeNome = g.Key.Nome,
                Estado = g.Key.Estado,
                Status = g.Key.Status,
                Tipo = g.Key.TipoAtividade,
                Representantes = string.Join(", ", g.Itens.Select(v => v.representante.Nome).Distinct().OrderBy(r => r)),
                Clientes = g.ContagemClientes,
                ClientesPercentual = (float)g.ContagemClientes / clientesTotal,
                ValorUltimaVenda = g.Itens.Where(v => v.venda.Emissao == g.UltimaVenda).Sum(v => v.vendaProduto.Valor),
                DiasSemVendas = DateOnly.FromDateTime(DateTime.Now).DayNumber - g.UltimaVenda.DayNumber,
                UltimaVenda = g.UltimaVenda,
                PrimeiraVenda = g.PrimeiraVenda,
                ValorTotal = g.SomaValor,
                ValorPercentual = valorTotal == 0 ? 0 : (float)(g.SomaValor / valorTotal),
                Rentabilidade = g.SomaRentabilidade,
                RentabilidadePercentual = rentabilidadeTotal == 0 ? 0 : (float)(g.SomaRentabilidade / rentabilidadeTotal),
                Quantidade = g.SomaQuantidade,
                QuantidadePercentual = (float)(g.SomaQuantidade / quantidadeTotal),
                Litros = g.SomaLitros,
                LitrosPercentual = litrosTotal == 0 ? 0 : (float)(g.SomaLitros / litrosTotal),
                Quilos = g.SomaQuilos,
                QuilosPercentual = quilosTotal == 0 ? 0 : (float)(g.SomaQuilos / quilosTotal),
                Metros = g.SomaMetros,
                MetrosPercentual = metrosTotal == 0 ? 0 : (float)(g.SomaMetros / metrosTotal),
                Valor1 = g.SomaValor1,
                Valor1Percentual = valor1Total == 0 ? 0 : (float)(g.SomaValor1 / valor1Total),
                Valor2 = g.SomaValor2,
                Valor2Percentual = valor2Total == 0 ? 0 : (float)(g.SomaValor2 / valor2Total),
                Valor3 = g.SomaValor3,
                Valor3Percentual = valor3Total == 0 ? 0 : (float)(g.SomaValor3 / valor3Total),
                Valor4 = g.SomaValor4,
                Valor4Percentual = valor4Total == 0 ? 0 : (float)(g.SomaValor4 / valor4Total),
                Valor5 = g.SomaValor5,
                Valor5Percentual = valor5Total == 0 ? 0 : (float)(g.SomaValor5 / valor5Total),
                Pedidos = g.ContagemVendas,
                PedidosPercentual = (float)g.ContagemVendas / pedidosTotal,
                Margem = (float)g.SomaRentabilidade / (float)g.SomaValor,
                TicketMedio = g.SomaValor / g.ContagemVendas,
                PrecoMedioProduto = g.SomaValor / (decimal)g.SomaQuantidade,
                TempoDeVida = g.UltimaVenda.DayNumber - g.PrimeiraVenda.DayNumber
            })
            .OrderBy(g => g.UltimaVenda);
    }
}
