/*
 * Scores customers from one to five stars on three measures: how recently they last bought, how
 * often they buy and how much they spend per sale. It averages the three into an overall Nota with
 * a text description. The batch path, GetClientesAvaliacao, computes four things in parallel
 * tasks: the inactivity window, per-customer sale statistics, and the store-wide frequency and
 * ticket bounds. It awaits all four, then feeds each customer's figures to the private numeric
 * overloads. The single-customer path, GetFromCliente, reads the Database through the overloads
 * taking clienteID and rebuilds the store-wide bounds on every call. Both paths repeat the same
 * bucket rules, so a change to one scoring rule has to be made in both overloads.
 */
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;
using ElementoCliente = ValraRen.Model.Elemento.Cliente;

namespace ValraRen.Services;

public static class AvaliacaoRFVService
{
    /// <summary>
    /// Maps a Nota to a label prefixed with its star count; any value outside the six named members
    /// gives an empty string. GetFromCliente uses this numbered form.
    /// </summary>
    public static string GetDescricaoGeral(Nota nota) =>nota switch
    {
        Nota.ZeroEstrelas => "0 - Sem avaliação",
        Nota.UmaEstrela => "1 - Muito baixa",
        Nota.DuasEstrelas => "2 - Baixa",
        Nota.TresEstrelas => "3 - Média",
        Nota.QuatroEstrelas => "4 - Alta",
        Nota.CincoEstrelas => "5 - Excelente",
        _ => string.Empty,
    };

    /// <summary>
    /// Same labels without the numeric prefix, used by the batch evaluation.
    /// </summary>
    public static string GetDescricaoGeralSemNumero(Nota nota) => nota switch
    {
        Nota.ZeroEstrelas => "Sem avaliação",
        Nota.UmaEstrela => "Muito baixa",
        Nota.DuasEstrelas => "Baixa",
        Nota.TresEstrelas => "Média",
        Nota.QuatroEstrelas => "Alta",
        Nota.CincoEstrelas => "Excelente",
        _ => string.Empty,
    };

    /// <summary>
    /// Returns one pair per customer that has at least one sale with sale lines, because every join
    /// here is an inner join; customers without sales are left out rather than scored zero. The
    /// result is a deferred query, so the per-customer scoring runs each time it is enumerated.
    /// </summary>
    public static async Task<IEnumerable<(Cliente cliente, Avaliacao avaliacao)>> GetClientesAvaliacao(Database database,
                                                                                                       ConfiguracoesAtividade configuracoesAtividade)
    {
        ArgumentNullException.ThrowIfNull(database, nameof(database));
        ArgumentNullException.ThrowIfNull(configuracoesAtividade, nameof(configuracoesAtividade));
        // End of the allowed period is the reference for days since last purchase, while the
        // inactivity window below is measured back from DataFinalSelecionada.
        DateOnly dataFinal = database.PeriodoPermitido.Final;
        // Inactivity window in days: the day count from DataFinalSelecionada minus
        // MesesParaSeTornarInativo months up to DataFinalSelecionada, so three months gives
        // roughly 90 days depending on month lengths.
        Task<int> diasSemComprasParaSeTornarInativoTask = Task.Run(() =>
        {
            return (database.DataFinalSelecionada.AddMonths(configuracoesAtividade.MesesParaSeTornarInativo * -1))
                .DiasAte(database.DataFinalSelecionada);
        });
        // Per-customer figures from the sale and sale-line tables: first and last emission dates,
        // number of distinct sale IDs, and the sum of line values as total spent.
        Task<IEnumerable<(int clienteID, DateOnly minEmissao, DateOnly maxEmissao, int qtdCompras, decimal totalGasto)>> estatisticasVendasClienteTask = Task.Run(() =>
        {
            var clientesVendas = from cliente in database.Clientes
                                 join venda in database.TodasVendas on cliente.ID equals venda.ClienteID
                                 select new { cliente, venda };
            var clientesVendaVendasProduto = from vendaCliente in clientesVendas
                                             join vendaProduto in database.TodasVendasProduto on vendaCliente.venda.ID equals vendaProduto.VendaID
                                             select new { vendaCliente, vendaProduto };
            // Each group keeps the sale with each of its lines, so a sale with several lines still
            // counts once in qtdCompras through Distinct, while every line adds to totalGasto.
            return from agrupado in clientesVendaVendasProduto.GroupBy(c => c.vendaCliente.cliente.ID, v => new { v.vendaCliente.venda, v.vendaProduto })
                   select (clienteID: agrupado.Key,
                           minEmissao: agrupado.Min(x => x.venda.Emissao),
                           maxEmissao: agrupado.Max(x => x.venda.Emissao),
                           qtdCompras: agrupado.Select(x => x.venda.ID).Distinct().Count(),
                           totalGasto: agrupado.Sum(x => x.vendaProduto.Valor));
        });

        // Store-wide purchase-frequency bounds: per-customer frequencies are sorted and passed
        // through Mediana, and the first and last elements of that result become the lower and
        // upper bounds used for bucketing.
        Task<(double frequenciaMinima, double frequenciaMaxima)> rangeFrequenciaTask = Task.Run(() =>
        {
            var frequenciaComprasPorCliente = CalculadoraKPI.FrequenciaCompraClientesEmDias(database.TodasVendas);
            var totaisFrequenciaCompra = frequenciaComprasPorCliente.OrderBy(x => x.frequencia)
                                                                    .Mediana();
            var clientesMinimoFrequenciaCompra = totaisFrequenciaCompra.ToArray();
            // First and Last throw InvalidOperationException if Mediana yields an empty sequence.
            var frequenciaMinimaCliente = clientesMinimoFrequenciaCompra.First().frequencia;
            var frequenciaMaximaCliente = clientesMinimoFrequenciaCompra.Last().frequencia;
            return (frequenciaMinimaCliente, frequenciaMaximaCliente);
        });

        // Same bounding approach for ticket medio, using TicketMedio.GetTotalPorEntidade per
        // customer; Value is converted to decimal to match the per-customer ticket.
        Task<(decimal tmMinimo, decimal tmMaximo)> rangeTicketMedioTask = Task.Run(() =>
        {
            var tmPorEntidade = new TicketMedio(database);
            var clientesFaixaTm = tmPorEntidade.GetTotalPorEntidade(new ElementoCliente(database), true);
            var valoresFaixaTm = clientesFaixaTm.OrderBy(x => x.Value)
                                                .Mediana();

            var clientesMinimoTm = valoresFaixaTm.ToArray();
            decimal ticketMedioMinimo = Convert.ToDecimal(clientesMinimoTm.First().Value);
            decimal ticketMedioMaximo = Convert.ToDecimal(clientesMinimoTm.Last().Value);
            return (tmMinimo: ticketMedioMinimo, tmMaximo: ticketMedioMaximo);
        });
        // All four tasks are started before the first await, so they run concurrently; awaiting
        // them in sequence only collects their results.
        int diasSemComprasParaSeTornarInativo = await diasSemComprasParaSeTornarInativoTask;
        var estatisticasVendasCliente = await estatisticasVendasClienteTask;
        (double frequenciaMinima, double frequenciaMaxima) = await rangeFrequenciaTask;
        (decimal tmMinimo, decimal tmMaximo) = await rangeTicketMedioTask;

        // Each customer's frequency comes from the distinct sale count and the first and last
        // emission dates. The ticket comes from total spent divided by sale count, both through
        // CalculadoraKPI, and both are then scored against the shared bounds.
        var clientesFiltrados = from cliente in database.Clientes
                                join estatisticasVendas in estatisticasVendasCliente on cliente.ID equals estatisticasVendas.clienteID
                                select (cliente,
                                        avaliacao: AvaliacaoRFVService.GetClientesAvaliacao(diasSemComprasParaSeTornarInativo,
                                                                         estatisticasVendas.maxEmissao,
                                                                         dataFinal,
                                                                         CalculadoraKPI.FrequenciaCompraEmDias(estatisticasVendas.qtdCompras,
                                                                                                               estatisticasVendas.minEmissao,
                                                                                                               estatisticasVendas.maxEmissao),
                                                                         frequenciaMinima,
                                                                         frequenciaMaxima,
                                                                         CalculadoraKPI.TicketMedio(estatisticasVendas.totalGasto, estatisticasVendas.qtdCompras),
                                                                         tmMinimo,
                                                                         tmMaximo));
        return clientesFiltrados;
    }

    /// <summary>
    /// Scores one customer straight from the Database. Unlike the batch path, it counts purchases
    /// by distinct days and uses the numbered description.
    /// </summary>
    public static Avaliacao GetFromCliente(int clienteID, Database database, ConfiguracoesAtividade configuracoesAtividade)
    {
        ArgumentNullExceptionExtensions.ThrowIfNull(database, configuracoesAtividade);
        // An ID of zero is rejected as if missing, with ArgumentNullException.
        if (clienteID == 0)
        {
            throw new ArgumentNullException(nameof(clienteID));
        }
        // A customer with no sales gets ZeroEstrelas everywhere and empty justifications. This
        // check also keeps the Max and the ticket division in the helpers from seeing an empty
        // set.
        if (!database.TodasVendas.Any(v => v.ClienteID == clienteID))
        {
            return new Avaliacao(Nota.ZeroEstrelas, GetDescricaoGeral(Nota.ZeroEstrelas), Nota.ZeroEstrelas, string.Empty, Nota.ZeroEstrelas, string.Empty, Nota.ZeroEstrelas, string.Empty);
        }
        var (notaUltimaCompra, justificativaUltimaCompra) = GetNotaUltimaCompra(clienteID, database, configuracoesAtividade);
        var (notaFrequenciaCompra, justificativaFrequenciaCompra) = GetNotaFrequenciaCompra(clienteID, database);
        var (notaTicketMedio, justificativaTicketMedio) = GetNotaTicketMedio(clienteID, database);

        // Rounded mean of the three notas: for example 5, 4 and 2 sum to 11, and 11/3 is 3.67,
        // which rounds to 4. A sum divided by three never ends in .5, so the midpoint rule of
        // Math.Round never applies.
        int mediaNotas = (int)Math.Round(Convert.ToDouble((int)notaUltimaCompra +
                                                          (int)notaFrequenciaCompra +
                                                          (int)notaTicketMedio) / 3);
        return new Avaliacao((Nota)mediaNotas, GetDescricaoGeral((Nota)mediaNotas), notaUltimaCompra, justificativaUltimaCompra, notaFrequenciaCompra, justificativaFrequenciaCompra, notaTicketMedio, justificativaTicketMedio);
    }

    /// <summary>
    /// Batch counterpart: scores a customer from precomputed figures and store-wide bounds, with no
    /// database access.
    /// </summary>
    private static Avaliacao GetClientesAvaliacao(int diasSemComprasParaSeTornarInativo,
                                                  DateOnly ultimaVendaCliente,
                                                  DateOnly dataFinal,
                                                  double frequenciaCompraCliente,
                                                  double frequenciaMinimaCliente,
                                                  double frequenciaMaximaCliente,
                                                  decimal ticketMedioCliente,
                                                  decimal ticketMedioMinimo,
                                                  decimal ticketMedioMaximo)
    {
        // Days since the last sale are counted from the customer's last emission to dataFinal.
        var (notaUltimaCompra, justificativaUltimaCompra) = GetNotaUltimaCompra(diasSemComprasParaSeTornarInativo,
                                                                                DateOnlyExtensions.DiasAte(ultimaVendaCliente, dataFinal),
                                                                                ultimaVendaCliente);

        var (notaFrequenciaCompra, justificativaFrequenciaCompra) = GetNotaFrequenciaCompra(frequenciaCompraCliente,
                                                                                            frequenciaMinimaCliente,
                                                                                            frequenciaMaximaCliente);

        var (notaTicketMedio, justificativaTicketMedio) = GetNotaTicketMedio(ticketMedioCliente,
                                                                             ticketMedioMinimo,
                                                                             ticketMedioMaximo);
        var notas = new[] { notaUltimaCompra, notaFrequenciaCompra, notaTicketMedio };
        // Rounded mean of the three notas, as in GetFromCliente, but labelled without the number.
        var mediaNota = GetMedia(notas);
        var avaliacao = new Avaliacao(mediaNota,
                                      GetDescricaoGeralSemNumero(mediaNota),
                                      notaUltimaCompra,
                                      justificativaUltimaCompra,
                                      notaFrequenciaCompra,
                                      justificativaFrequenciaCompra,
                                      notaTicketMedio,
                                      justificativaTicketMedio);
        return avaliacao;
    }
    /// <summary>
    /// Average of the notas, rounded with the default midpoint-to-even rule of Math.Round, so a
    /// mean of 2.5 becomes 2 and 3.5 becomes 4; with three notas that case cannot occur.
    /// </summary>
    private static Nota GetMedia(Nota[] notas)
    {
        return (Nota)(int)Math.Round(Convert.ToDouble(notas.Sum(nota => (int)nota)) / notas.Length);
    }
    /// <summary>
    /// Recency score: the inactivity window is split into five equal slices, and each slice elapsed
    /// costs one star, rounded up, with a floor of one.
    /// </summary>
    private static (Nota nota, string justificativa) GetNotaUltimaCompra(int diasParaSeTornarInativo, int diasDesdeAUltimaCompra, DateOnly dataUltimaCompra)
    {
        double parcela = diasParaSeTornarInativo / 5d;
        // Example with a 180-day window, where the slice is 36: 0 days gives 5, 40 days gives
        // ceil(5 - 1.11) = 4, 100 days gives ceil(2.22) = 3, and 144 days or more gives 1.
        var nota = (Nota)(int)Math.Max(1, Math.Ceiling(5 - (diasDesdeAUltimaCompra / parcela)));
        // The DateOnly becomes a midnight DateTime for the elapsed-time helper, whose text is
        // lowercased to follow the "Última compra" prefix.
        string justificativa = $"Última compra {DateTimeHelpers.GetEllapsedTimeDescription(dataUltimaCompra.ToDateTime(default)).ToLower()}";
        return (nota, justificativa);
    }

    /// <summary>
    /// Fewer days between purchases is better, so this scale runs opposite to the ticket scale:
    /// below the lower bound is five stars, above the upper bound is one star.
    /// </summary>
    private static (Nota nota, string justificativa) GetNotaFrequenciaCompra(double frequenciaCompraCliente,
                                                                             double frequenciaMinimaCliente,
                                                                             double frequenciaMaximaCliente)
    {
        Nota nota;
        if (frequenciaCompraCliente < frequenciaMinimaCliente)
        {
            nota = Nota.CincoEstrelas;
        }
        else if (frequenciaCompraCliente > frequenciaMaximaCliente)
        {
            nota = Nota.UmaEstrela;
        }
        else
        {
            // Inside the range, the GetParcela bucket over five parts is subtracted from five, so
            // a frequency nearer the upper bound gets fewer stars.
            int notaFrequencia = MathHelpers.GetParcela(frequenciaCompraCliente, frequenciaMinimaCliente, frequenciaMaximaCliente, 5);
            int notaInvertida = 5 - notaFrequencia;
            nota = (Nota)notaInvertida;
        }
        // N0 shows the frequency rounded to whole days, with the current culture's group
        // separators.
        string justificativa = $"Compra a cada {frequenciaCompraCliente:N0} dias";
        return (nota, justificativa);
    }

    /// <summary>
    /// Higher spend per sale is better: below the lower bound is one star, above the upper bound is
    /// five.
    /// </summary>
    private static (Nota nota, string value) GetNotaTicketMedio(decimal tmCliente, decimal tmMinimo, decimal tmMaximo)
    {
        Nota nota;
        if (tmCliente < tmMinimo)
        {
            nota = Nota.UmaEstrela;
        }
        else if (tmCliente > tmMaximo)
        {
            nota = Nota.CincoEstrelas;
        }
        else
        {
            // Inside the range, the GetParcela bucket is used directly and raised to at least one.
            nota = (Nota)Math.Max(1, MathHelpers.GetParcela(Convert.ToDouble(tmCliente),
                                                            Convert.ToDouble(tmMinimo),
                                                            Convert.ToDouble(tmMaximo), 5));
        }
        // Currency text, formatted with the current culture.
        string justificativa = tmCliente.ToString("C");
        return (nota, justificativa);
    }
    /// <summary>
    /// Database-reading recency score with the same slice rule as the numeric overload, but both
    /// the elapsed days and the inactivity window are measured against PeriodoPermitido.Final.
    /// </summary>
    private static (Nota nota, string justificativa) GetNotaUltimaCompra(int clienteID, Database database, ConfiguracoesAtividade configuracoesAtividade)
    {
        // Max over an empty sequence throws InvalidOperationException; GetFromCliente returns
        // early for customers without sales, so this call always has at least one sale.
        DateOnly dataUltimaCompra = database.TodasVendas.Where(x => x.ClienteID == clienteID)
                                                        .Max(x => x.Emissao);
        int diasDesdeAUltimaCompra = dataUltimaCompra.DiasAte(database.PeriodoPermitido.Final);
        var diasParaSeTornarInativo = (database.PeriodoPermitido.Final.AddMonths(configuracoesAtividade.MesesParaSeTornarInativo * -1)).DiasAte(database.PeriodoPermitido.Final);
        double parcela = diasParaSeTornarInativo / 5d;
        var nota = (Nota)(int)Math.Max(1, Math.Ceiling(5 - (diasDesdeAUltimaCompra / parcela)));
        string justificativa = $"Última compra {DateTimeHelpers.GetEllapsedTimeDescription(dataUltimaCompra.ToDateTime(default)).ToLower()}";
        return (nota, justificativa);
    }
    private static (Nota nota, string justificativa) GetNotaFrequenciaCompra(int clienteID, Database database)
    {
        var vendas = database.TodasVendas.Where(v => v.ClienteID == clienteID);
        // Purchases are counted as distinct emission dates, so several sales on one day count
        // once.
        int qtdCompras = vendas.Select(venda => venda.Emissao).Distinct().Count();
        // A single purchase day yields one star directly and skips the frequency computation.
        if (qtdCompras == 1)
        {
            return (Nota.UmaEstrela, "Comprou em um único dia");
        }
        // The bounds are rebuilt from all sales on every call, in the same way as
        // rangeFrequenciaTask.
        var frequenciaComprasPorCliente = CalculadoraKPI.FrequenciaCompraClientesEmDias(database.TodasVendas);
        var totaisFrequenciaCompra = frequenciaComprasPorCliente.OrderBy(x => x.frequencia)
                                                                .Mediana();
        var clientesMinimoFrequenciaCompra = totaisFrequenciaCompra.ToArray();
        var frequenciaMinimaCliente = clientesMinimoFrequenciaCompra.First().frequencia;
        var frequenciaMaximaCliente = clientesMinimoFrequenciaCompra.Last().frequencia;
        var frequenciaCompraCliente = CalculadoraKPI.FrequenciaCompraEmDias(database.TodasVendas.Where(v => v.ClienteID == clienteID));
        Nota nota;
        if (frequenciaCompraCliente < frequenciaMinimaCliente)
        {
            nota = Nota.CincoEstrelas;
        }
        else if (frequenciaCompraCliente > frequenciaMaximaCliente)
        {
            nota = Nota.UmaEstrela;
        }
        else
        {
            int notaFrequencia = MathHelpers.GetParcela(frequenciaCompraCliente, frequenciaMinimaCliente, frequenciaMaximaCliente, 5);
            int notaInvertida = 5 - notaFrequencia;
            nota = (Nota)notaInvertida;
        }
        string justificativa = $"Compra a cada {frequenciaCompraCliente:N0} dias";
        return (nota, justificativa);
    }

    private static (Nota nota, string value) GetNotaTicketMedio(int clienteID, Database database)
    {
        var tmPorEntidade = new TicketMedio(database);
        var cliente = new ElementoCliente(database);
        var clientesFaixaTm = tmPorEntidade.GetTotalPorEntidade(cliente, true);
        var totaisValoresFaixaTm = clientesFaixaTm.OrderBy(x => x.Value)
                                                   .Mediana();
        var clientesMinimoTm = totaisValoresFaixaTm.ToArray();
        // The static type of Value is not fixed here, so the bounds are dynamic and the
        // comparisons below are resolved at run time against the decimal ticket.
        dynamic tmMinimo = clientesMinimoTm.First().Value;
        dynamic tmMaximo = clientesMinimoTm.Last().Value;
        var idsVendas = database.TodasVendas.Where(v => v.ClienteID == clienteID).Select(venda => venda.ID).ToArray();
        // Total spent sums every sale-line Valor whose VendaID is one of the customer's sales.
        var totalGasto = idsVendas.Join(database.TodasVendasProduto, venda => venda, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => vendaProduto.Valor).Sum(x => x);
        // The divisor counts all of the customer's sales, including any without sale lines, which
        // the batch path leaves out through its inner join.
        decimal ticketMedio = CalculadoraKPI.TicketMedio(totalGasto, idsVendas.Length);
        Nota nota;
        if (ticketMedio < tmMinimo)
        {
            nota = Nota.UmaEstrela;
        }
        else if (ticketMedio > tmMaximo)
        {
            nota = Nota.CincoEstrelas;
        }
        else
        {
            nota = (Nota)Math.Max(1, MathHelpers.GetParcela(Convert.ToDouble(ticketMedio),
                                                            Convert.ToDouble(tmMinimo),
                                                            Convert.ToDouble(tmMaximo), 5));
        }
        var justificativa = ticketMedio.ToString("C");
        return (nota, justificativa);
    }
}
