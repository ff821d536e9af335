/*
 * Builds the rows of a client ABC-curve report from an in-memory sales database and a precomputed
 * classification for each client. Lista checks its inputs and totals every measure over all sale
 * product lines. It then joins clients, classifications, sales, product lines, cities, states and
 * representatives, groups the joined rows per client, and turns each group into one row. Each row
 * holds the client's totals, its share of each grand total and derived order statistics, with
 * CalculaDiasEntrePedidos supplying the average gap between order dates. The query is deferred, so
 * the work for each client and the progress reports happen only while the caller enumerates the
 * result.
 */
using ValraRen.Model;
using ValraRen.Services;
using Cyreren.Helpers.Extensions;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.CurvaABC.Visualizacoes;

/// <summary>
/// Relatório de clientes
/// </summary>
public class RelatorioCurvaABCClienteList
{
    /// <summary>
    /// Classificação do cliente
    /// </summary>
    public required eClassificacaoABC Classificacao { get; init; }

    /// <summary>
    /// Descrição da classificação do cliente (PES)
    /// </summary>
    [PesquisavelNaView]
    public string DescricaoClassificacao => this.Classificacao.GetDescription();

    /// <summary>
    /// Identificador único do cliente
    /// </summary>
    public required int ClienteID { get; init; }

    /// <summary>
    /// Nome do cliente (PES)
    /// </summary>
    [PesquisavelNaView]
    public required string Cliente { get; init; }

    /// <summary>
    /// Latitude
    /// </summary>
    public required string Latitude { get; init; }

    /// <summary>
    /// Longitude
    /// </summary>
    public required string Longitude { get; init; }

    /// <summary>
    /// Precisão da localização
    /// </summary>
    public required PrecisaoLocalizacao PrecisaoLocalizacao { get; init; }

    /// <summary>
    /// Ordem do cliente na curva ABC
    /// </summary>
    public required int Posicao { get; init; }

    ///<summary>
    /// Valor total
    /// </summary>
    public required decimal ValorTotal { get; init; }

    /// <summary>
    /// Valor percentual
    /// </summary>
    public required float ValorPercentual { get; init; }

    ///<summary>
    /// Rentabilidade Total
    /// </summary>
    public required decimal RentabilidadeTotal { get; init; }

    /// <summary>
    /// Rentabilidade percentual
    /// </summary>
    public required float RentabilidadePercentual { get; init; }

    ///<summary>
    /// Quantidade Total
    /// </summary>
    public required double QuantidadeTotal { get; init; }

    /// <summary>
    /// Quantidade percentual
    /// </summary>
    public required float QuantidadePercentual { get; init; }

    ///<summary>
    /// Litros Total
    /// </summary>
    public required double LitrosTotal { get; init; }

    /// <summary>
    /// Litros percentual
    /// </summary>
    public required float LitrosPercentual { get; init; }

    ///<summary>
    /// Quilos Total
    /// </summary>
    public required double QuilosTotal { get; init; }

    /// <summary>
    /// Quilos percentual
    /// </summary>
    public required float QuilosPercentual { get; init; }

    ///<summary>
    /// Metros Total
    /// </summary>
    public required double MetrosTotal { get; init; }

    /// <summary>
    /// Metros percentual
    /// </summary>
    public required float MetrosPercentual { get; init; }

    ///<summary>
    /// Valor 1 Total
    /// </summary>
    public required decimal Valor1Total { get; init; }

    /// <summary>
    /// Valor 1 percentual
    /// </summary>
    public required float Valor1Percentual { get; init; }

    ///<summary>
    /// Valor 2 Total
    /// </summary>
    public required decimal Valor2Total { get; init; }

    /// <summary>
    /// Valor 2 percentual
    /// </summary>
    public required float Valor2Percentual { get; init; }

    ///<summary>
    /// Valor 3 Total
    /// </summary>
    public required decimal Valor3Total { get; init; }

    /// <summary>
    /// Valor 3 percentual
    /// </summary>
    public required float Valor3Percentual { get; init; }

    ///<summary>
    /// Valor 4 Total
    /// </summary>
    public required decimal Valor4Total { get; init; }

    /// <summary>
    /// Valor 4 percentual
    /// </summary>
    public required float Valor4Percentual { get; init; }

    ///<summary>
    /// Valor 5 Total
    /// </summary>
    public required decimal Valor5Total { get; init; }

    /// <summary>
    /// Valor 5 percentual
    /// </summary>
    public required float Valor5Percentual { get; init; }

    /// <summary>
    /// Quantidade de pedidos no período
    /// </summary>
    public required int Pedidos { get; init; }

    /// <summary>
    /// Percentual de pedidos no período
    /// </summary>
    public required float PedidosPercentual { get; init; }

    /// <summary>
    /// Margem
    /// </summary>
    public required float Margem { get; init; }
    /// <summary>
    /// Valor médio por pedidos
    /// </summary>
    public required decimal TicketMedio { get; init; }

    /// <summary>
    /// Dias entre pedidos
    /// </summary>
    public required double DiasEntrePedidos { get; init; }

    /// <summary>
    /// Valor médio por mês
    /// </summary>
    public required decimal ValorPorMes { get; init; }

    /// <summary>
    /// Tempo de vida em dias
    /// </summary>
    public required int TempoDeVida { get; init; }

    /// <summary>
    /// Última venda
    /// </summary>
    public required DateOnly UltimaVenda { get; init; }

    /// <summary>
    /// Valor última venda
    /// </summary>
    public required decimal ValorUltimaVenda { get; init; }

    /// <summary>
    /// Representantes
    /// </summary>
    [PesquisavelNaView]
    public required string Representantes { get; init; }

    /// <summary>
    /// CNPJ
    /// </summary>
    [PesquisavelNaView]
    public required string CNPJ { get; init; }

    /// <summary>
    /// Endereço
    /// </summary>
    [PesquisavelNaView]
    public required string Endereco { get; init; }

    /// <summary>
    /// Cidade
    /// </summary>
    [PesquisavelNaView]
    public required string Cidade { get; init; }

    /// <summary>
    /// Estado
    /// </summary>
    [PesquisavelNaView]
    public required string Estado { get; init; }

    /// <summary>
    /// CEP
    /// </summary>
    [PesquisavelNaView]
    public required string CEP { get; init; }

    /// <summary>
    /// Email
    /// </summary>
    [PesquisavelNaView]
    public required string Email { get; init; }

    /// <summary>
    /// Telefone
    /// </summary>
    [PesquisavelNaView]
    public required string Telefone { get; init; }

    /// <summary>
    /// Observações
    /// </summary>
    [PesquisavelNaView]
    public required string Observacoes { get; init; }

    /// <summary>
    /// Se a linha está visível
    /// </summary>
    public required bool Visivel { get; set; }

    /// <summary>
    /// Lista
    /// </summary>
    /// <param name="virtualDatabase"></param>
    /// <param name="clientesClassificacao"></param>
    /// <param name="progresso"></param>
    /// <returns></returns>
    public static IEnumerable<RelatorioCurvaABCClienteList>? Lista(Database virtualDatabase, IEnumerable<ClienteClassificacaoABC> clientesClassificacao, IProgress<double> progresso)
    {
        // A null database raises ArgumentException carrying the parameter name, not
        // ArgumentNullException.
        if (virtualDatabase is null)
        {
            throw new ArgumentException($"Banco obrigatório", nameof(virtualDatabase));
        }
        // A null classification list is rejected the same way, before any totals are computed.
        if (clientesClassificacao is null)
        {
            throw new ArgumentException($"Classificações de clientes obrigatória", nameof(clientesClassificacao));
        }

        // With no sales at all, null is returned instead of an empty sequence, so callers must
        // handle both outcomes.
        if (virtualDatabase.Vendas.Any() is false)
        {
            return null;
        }

        if (clientesClassificacao is null)
        {
            return null;
        }

        // Counts every sale in the database, including those of clients dropped by the joins
        // below; it is the denominator of PedidosPercentual.
        var pedidosTotal = virtualDatabase.Vendas.Count();

        var totalClientes = virtualDatabase.Clientes.Count();

        // Progress is reported about once per hundredth of the clients. Integer division gives,
        // for 250 clients, a step of 2, so every second processed client reports.
        var incrementarACadaQuantosClientes = totalClientes / 100;

        // Fewer than 100 clients give a step of 0, which cannot serve as the modulo below; forcing
        // 1 makes every client report.
        if (incrementarACadaQuantosClientes == 0)
        {
            incrementarACadaQuantosClientes = 1;
        }

        // Kept as a double so the progress division yields a fraction rather than an integer. The
        // lambda below captures this local, so enumerating the result a second time keeps counting
        // from where the first pass stopped.
        var clientesProcessados = 0d;

        // Grand totals over every product line, used as denominators for the percentages of each
        // client. Each percentage is a fraction, not a percent: a client value of 250 against a
        // total of 1000 gives 0.25, and a total of zero gives 0.
        var valorTotal = virtualDatabase.VendasProduto.Sum(v => v.Valor);
        var rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
        var quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
        // Optional measures are summed only when the database flags them as present; otherwise the
        // total is 0, which later forces the matching percentage to 0.
        var litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0d;
        var quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0d; ;
        var metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0d;
        // For the five ValorN measures, a zero total also skips the sum for each client, so
        // ValorNTotal on every row is 0 too.
        var valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : 0;
        var valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : 0;
        var valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : 0;
        var valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : 0;
        var valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : 0;

        // All joins are inner joins, so a client without a classification, sale, product line,
        // city, state or representative produces no row. Each joined row is one product line of
        // one sale together with its representative. Grouping by the client's descriptive fields
        // and classification collects these rows per client, and rows come out in ascending
        // Posicao order with default PrecisaoLocalizacao and Visivel set to true.
        return virtualDatabase.Clientes
            .Join(clientesClassificacao, clientes => clientes.ID, classificacoes => classificacoes.ClienteID, (clientes, classificacoes) => new { clientes, classificacoes })
            .Join(virtualDatabase.Vendas, a => a.clientes.ID, vendas => vendas.ClienteID, (a, vendas) => new { a, vendas })
            .Join(virtualDatabase.VendasProduto, a => a.vendas.ID, vendasProduto => vendasProduto.VendaID, (a, vendasProduto) => new { a, vendasProduto })
            .Join(virtualDatabase.Cidades, a => a.a.a.clientes.CidadeID, cidades => cidades.ID, (a, cidades) => new { a, cidades })
            .Join(virtualDatabase.Estados, a => a.cidades.EstadoID, estados => estados.ID, (a, estados) => new { a, estados })
            .Join(virtualDatabase.Representantes, a => a.a.a.a.vendas.RepresentanteID, representantes => representantes.ID, (a, representantes) => new { a, representantes })
            .GroupBy
            (a => new
                {
                    a.a.a.a.a.a.clientes.ID,
                    a.a.a.a.a.a.clientes.Nome,
                    a.a.a.a.a.a.clientes.Latitude,
                    a.a.a.a.a.a.clientes.Longitude,
                    CNPJ = ValraRen.VirtualDatabase.DataModel.Cliente.GetCnpjFormatado(a.a.a.a.a.a.clientes.CnpjTotal),
                    a.a.a.a.a.a.clientes.Endereco,
                    Cidade = a.a.a.cidades.Nome,
                    Estado = a.a.estados.Nome,
                    a.a.a.a.a.a.clientes.CEP,
                    a.a.a.a.a.a.clientes.Email,
                    a.a.a.a.a.a.clientes.Telefone,
                    a.a.a.a.a.a.clientes.Observacoes,
                    a.a.a.a.a.a.classificacoes.Classificacao,
                    a.a.a.a.a.a.classificacoes.Posicao,
                }, a => new { a.a.a.a.vendasProduto, a.a.a.a.a.vendas, a.representantes })
            .OrderBy(g => g.Key.Posicao)
            .Select(g =>
            {
                // These lists hold one entry per joined row, so a sale with three product lines
                // appears three times in vendas; for that reason, later counts use distinct sale
                // IDs or distinct dates.
                var vendas = g.Select(v => v.vendas).ToList();
                // Feeds the measure sums for each client. ValorUltimaVenda sums the product lines
                // of every sale emitted on the last date, so two sales on that day are added
                // together. Representantes joins one name per joined row, so a name appears once
                // per product line.
                var vendasProduto = g.Select(v => v.vendasProduto).ToList();
                // This is the numerator of ValorPercentual, the denominator of Margem
                // (rentabilidade divided by value, 0 when the value is 0) and the basis of
                // TicketMedio and ValorPorMes.
                var valorTotalCliente = g.Sum(v => v.vendasProduto.Valor);

                // Counts only clients that survive the joins, so when clients are dropped, the
                // reported ratio can stay well below 1.
                clientesProcessados++;

                // The report at exactly totalClientes is skipped, so no 1.0 comes from here. With
                // 250 clients, reports arrive at 2, 4, up to 248, giving values from 0.008 to
                // 0.992.
                if (progresso is not null && clientesProcessados % incrementarACadaQuantosClientes == 0 && clientesProcessados != totalClientes)
                {
                    progresso.Report(clientesProcessados / totalClientes);
                }

                // TicketMedio divides the client value by its distinct sale IDs, so 900 over 3
                // sales gives 300. ValorPorMes returns the whole value when the first and last
                // dates match; otherwise it divides by the DiasAte span and multiplies by 31, so
                // 620 over 62 days gives 310. TempoDeVida uses DiasUteisAte rather than DiasAte.
                return new
                {
                    args = g,
                    vendas,
                    vendasProduto,
                    valorTotalCliente,
                    dataPrimeiraVendaCliente = g.Min(v => v.vendas.Emissao),
                    dataUltimaVendaCliente = g.Max(v => v.vendas.Emissao)
                };
            })
            .Select(g => new
            {
                g.args,
                g.vendas,
                g.vendasProduto,
                g.valorTotalCliente,
                g.dataPrimeiraVendaCliente,
                g.dataUltimaVendaCliente,
                TicketMedio = g.valorTotalCliente / g.vendas.Select(v => v.ID).Distinct().Count(),
                ValorPorMes = g.dataPrimeiraVendaCliente == g.dataUltimaVendaCliente ? g.valorTotalCliente : g.valorTotalCliente / (decimal)g.dataPrimeiraVendaCliente.DiasAte(g.dataUltimaVendaCliente) * 31m,
                DiasEntrePedidos = CalculaDiasEntrePedidos(g.vendas, g.dataPrimeiraVendaCliente.DiasAte(g.dataUltimaVendaCliente)),
                TempoDeVida = g.dataPrimeiraVendaCliente.DiasUteisAte(g.dataUltimaVendaCliente),
                Rentabilidade = g.vendasProduto.Sum(v => v.Rentabilidade),
                Quantidade = g.vendasProduto.Sum(v => v.Quantidade),
                Litros = g.vendasProduto.Sum(v => v.Litros),
                Quilos = g.vendasProduto.Sum(v => v.Quilos),
                Metros = g.vendasProduto.Sum(v => v.Metros),
                Valor1 = valor1Total == 0 ? 0 : g.vendasProduto.Sum(v => v.Valor1),
                Valor2 = valor2Total == 0 ? 0 : g.vendasProduto.Sum(v => v.Valor2),
                Valor3 = valor3Total == 0 ? 0 : g.vendasProduto.Sum(v => v.Valor3),
                Valor4 = valor4Total == 0 ? 0 : g.vendasProduto.Sum(v => v.Valor4),
                Valor5 = valor5Total == 0 ? 0 : g.vendasProduto.Sum(v => v.Valor5),
                Pedidos = g.args.Select(v => v.vendas.ID).Distinct().Count(),
                Representantes = string.Join(", ", g.args.Select(c => c.representantes.Nome).Select(r => r))
            }).Select(g => new RelatorioCurvaABCClienteList
            {
                Classificacao = g.args.Key.Classificacao,
                ClienteID = g.args.Key.ID,
                Cliente = g.args.Key.Nome,
                Latitude = g.args.Key.Latitude,
                Longitude = g.args.Key.Longitude,
                PrecisaoLocalizacao = default,
                Posicao = g.args.Key.Posicao,
                ValorTotal = g.valorTotalCliente,
                ValorPercentual = valorTotal == decimal.Zero ? 0 : (float)g.valorTotalCliente / (float)valorTotal,
                RentabilidadeTotal = g.Rentabilidade,
                RentabilidadePercentual = rentabilidadeTotal == decimal.Zero ? 0 : (float)g.Rentabilidade / (float)rentabilidadeTotal,
                QuantidadeTotal = g.Quantidade,
                QuantidadePercentual = quantidadeTotal == 0 ? 0 : (float)g.Quantidade / (float)quantidadeTotal,
                LitrosTotal = g.Litros,
                LitrosPercentual = litrosTotal == 0 ? 0 : (float)g.Litros / (float)litrosTotal,
                QuilosTotal = g.Quilos,
                QuilosPercentual = quilosTotal == 0 ? 0 : (float)g.Quilos / (float)quilosTotal,
                MetrosTotal = g.Metros,
                MetrosPercentual = metrosTotal == 0 ? 0 : (float)g.Metros / (float)metrosTotal,
                Valor1Total = g.Valor1,
                Valor1Percentual = valor1Total == 0 ? 0 : (float)g.Valor1 / (float)valor1Total,
                Valor2Total = g.Valor2,
                Valor2Percentual = valor2Total == 0 ? 0 : (float)g.Valor2 / (float)valor2Total,
                Valor3Total = g.Valor3,
                Valor3Percentual = valor3Total == 0 ? 0 : (float)g.Valor3 / (float)valor3Total,
                Valor4Total = g.Valor4,
                Valor4Percentual = valor4Total == 0 ? 0 : (float)g.Valor4 / (float)valor4Total,
                Valor5Total = g.Valor5,
                Valor5Percentual = valor5Total == 0 ? 0 : (float)g.Valor5 / (float)valor5Total,
                Pedidos = g.Pedidos,
                PedidosPercentual = pedidosTotal == 0 ? 0 : (float)g.Pedidos / (float)pedidosTotal,
                Margem = g.valorTotalCliente == 0 ? 0 : (float)g.Rentabilidade / (float)g.valorTotalCliente,
                TicketMedio = g.TicketMedio,
                DiasEntrePedidos = g.DiasEntrePedidos,
                ValorPorMes = g.ValorPorMes,
                TempoDeVida = g.TempoDeVida,
                UltimaVenda = g.dataUltimaVendaCliente,
                ValorUltimaVenda = g.args.Where(v => v.vendas.Emissao == g.dataUltimaVendaCliente).Sum(v => v.vendasProduto.Valor),
                Representantes = g.Representantes,
                CNPJ = g.args.Key.CNPJ,
                Endereco = g.args.Key.Endereco,
                Cidade = g.args.Key.Cidade,
                Estado = g.args.Key.Estado,
                CEP = g.args.Key.CEP,
                Email = g.args.Key.Email,
                Telefone = g.args.Key.Telefone,
                Observacoes = g.args.Key.Observacoes,
                Visivel = true
            });
    }

    /// <summary>
    /// Average days between distinct order dates: the day span is divided by the number of gaps
    /// between distinct order dates, using integer division. The result is returned as int and
    /// widened to double on the row.
    /// </summary>
    private static int CalculaDiasEntrePedidos(List<Venda> vendas, int dias)
    {
        // A zero span, meaning every order falls on one date, returns 0 before any grouping.
        if (dias == 0)
        {
            return 0;
        }

        // Grouping by client and emission date collapses the repeated entries of one sale, and
        // several sales on the same day, into one order date. Subtracting 1 turns the count of
        // dates into a count of gaps: 3 dates give 2 gaps.
        var divisor = vendas.GroupBy(v => new
        {
            ClienteID = v.ClienteID,
            EmissaoData = v.Emissao
        }).Select(g => "").Count() - 1;

        // A single distinct date leaves 0 gaps; returning 0 avoids dividing by zero.
        if (divisor == 0)
        {
            return 0;
        }

        // Integer division truncates: 61 days over 2 gaps gives 30.
        return dias / divisor;
    }

    /// <summary>
    /// Calcula a diferença em dias da data de venda e a data final selecionada no topo (data do sistema)
    /// </summary>
    /// <param name="dataFinal"></param>
    /// <param name="dataFinalFiltro"></param>
    /// <returns></returns>
    private static int CalculaDiasUltimaVenda(DateOnly dataFinal, DateOnly dataFinalFiltro)
    {
        // Subtracts the sale date from the filter date and takes the Days part, so a sale before
        // the filter date gives a positive count.
        return dataFinalFiltro.Subtract(dataFinal).Days;
    }
}
