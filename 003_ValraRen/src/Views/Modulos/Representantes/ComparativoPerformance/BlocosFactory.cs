/*
 * Builds the data for the performance comparison dashboard: one value block per indicator (sales
 * value, clients served, clients opened, orders, average ticket, profitability, margin, product
 * mix, cities), each holding a headline total for the current period, its growth over the previous
 * period and a ranking of representatives. GetBlocosFactory is the entry point: it takes the sale
 * lists of both periods, optionally strips returns from them, and stores everything in init-only
 * properties that the Get methods read. Each Get method is independent and can be called in any
 * order. Value and profitability blocks return null when the logged-in user lacks permission; the
 * ranking work is moved to the thread pool with Task.Run and awaited one call after another.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Representantes.ComparativoPerformance.BlocoValores;
using Cyreren.Helpers.Datas;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance;

/// <summary>
/// Holds the two periods' sales in immutable form; every Get method reads these properties and none
/// of them changes them, so one instance can produce all the blocks for a given pair of periods.
/// </summary>
public class BlocosFactory
{
    /// <summary>
    /// Number of representatives shown in each block's ranking; only the current period's ranking
    /// is cut to this size, while the previous period's ranking is kept whole for lookups.
    /// </summary>
    private const int TAMANHO_RANKINGS = 6;

    /// <summary>
    /// Source passed to RankingServices and the client-opening services; GetCidades also reads its
    /// ClientesForaPeriodo collection to map clients to cities.
    /// </summary>
    public required VirtualDatabase.DataModel.Database VirtualDatabase { get; init; }
    public required Periodo Periodo { get; init; }
    public required Periodo PeriodoAnterior { get; init; }
    /// <summary>
    /// Raw current-period lists, returns included; the value, profitability and margin blocks read
    /// these rather than the filtered ones.
    /// </summary>
    public required List<VirtualDatabase.DataModel.Venda> Vendas { get; init; }
    public required List<VirtualDatabase.DataModel.VendaProduto> VendasProdutos { get; init; }
    public required List<VirtualDatabase.DataModel.Venda> VendasPeriodoAnterior { get; init; }
    public required List<VirtualDatabase.DataModel.VendaProduto> VendasProdutosPeriodoAnterior { get; init; }
    /// <summary>
    /// Lists with returns removed when the factory was built with deveAbaterDevolucoes set,
    /// otherwise the very same list objects as the raw ones.
    /// </summary>
    public required List<VirtualDatabase.DataModel.Venda> VendasSemDevolucoes { get; init; }
    public required List<VirtualDatabase.DataModel.VendaProduto> VendasProdutosSemDevolucoes { get; init; }
    public required List<VirtualDatabase.DataModel.Venda> VendasPeriodoAnteriorSemDevolucoes { get; init; }
    public required List<VirtualDatabase.DataModel.VendaProduto> VendasProdutosPeriodoAnteriorSemDevolucoes { get; init; }
    /// <summary>
    /// Set to exactly the same lists as the SemDevolucoes properties above; the Get methods read
    /// this set for the client, order, ticket, product and city blocks.
    /// </summary>
    public required List<VirtualDatabase.DataModel.Venda> VendasSemDevolucao { get; init; }
    public required List<VirtualDatabase.DataModel.VendaProduto> VendasProdutosSemDevolucao { get; init; }
    public required List<VirtualDatabase.DataModel.Venda> VendasPeriodoAnteriorSemDevolucao { get; init; }
    public required List<VirtualDatabase.DataModel.VendaProduto> VendasProdutosPeriodoAnteriorSemDevolucao { get; init; }

    /// <summary>
    /// Creates the factory and decides, once for all blocks, whether returned sales take part in
    /// the counts. With deveAbaterDevolucoes false no filtering or copying happens: for example
    /// VendasSemDevolucao and Vendas then hold the same reference, so a change to one list shows in
    /// both.
    /// </summary>
    public static BlocosFactory GetBlocosFactory
    (
        VirtualDatabase.DataModel.Database virtualDatabase,
        Periodo periodo,
        Periodo periodoAnterior,
        List<VirtualDatabase.DataModel.Venda> vendas,
        List<VirtualDatabase.DataModel.VendaProduto> vendasProdutos,
        List<VirtualDatabase.DataModel.Venda> vendasPeriodoAnterior,
        List<VirtualDatabase.DataModel.VendaProduto> vendasProdutosPeriodoAnterior,
        bool deveAbaterDevolucoes
    )
    {
        // Keeps only rows whose Devolucao flag is false; ToList materializes a new list so later
        // enumerations do not re-run the filter.
        var vendasSemDevolucoes = deveAbaterDevolucoes
            ? vendas.Where(x => x.Devolucao == false).ToList()
            : vendas;

        var vendasProdutosSemDevolucoes = deveAbaterDevolucoes
            ? vendasProdutos.Where(x => x.Devolucao == false).ToList()
            : vendasProdutos;

        var vendasPeriodoAnteriorSemDevolucoes = deveAbaterDevolucoes
            ? vendasPeriodoAnterior.Where(x => x.Devolucao == false).ToList()
            : vendasPeriodoAnterior;

        var vendasProdutosPeriodoAnteriorSemDevolucoes = deveAbaterDevolucoes
            ? vendasProdutosPeriodoAnterior.Where(x => x.Devolucao == false).ToList()
            : vendasProdutosPeriodoAnterior;

        // Each filtered list is assigned to two properties, so both property sets always describe
        // the same data.
        return new BlocosFactory
        {
            VirtualDatabase = virtualDatabase,
            Periodo = periodo,
            PeriodoAnterior = periodoAnterior,
            Vendas = vendas,
            VendasProdutos = vendasProdutos,
            VendasPeriodoAnterior = vendasPeriodoAnterior,
            VendasProdutosPeriodoAnterior = vendasProdutosPeriodoAnterior,
            VendasSemDevolucoes = vendasSemDevolucoes,
            VendasProdutosSemDevolucoes = vendasProdutosSemDevolucoes,
            VendasPeriodoAnteriorSemDevolucoes = vendasPeriodoAnteriorSemDevolucoes,
            VendasProdutosPeriodoAnteriorSemDevolucoes = vendasProdutosPeriodoAnteriorSemDevolucoes,
            VendasSemDevolucao = vendasSemDevolucoes,
            VendasProdutosSemDevolucao = vendasProdutosSemDevolucoes,
            VendasPeriodoAnteriorSemDevolucao = vendasPeriodoAnteriorSemDevolucoes,
            VendasProdutosPeriodoAnteriorSemDevolucao = vendasProdutosPeriodoAnteriorSemDevolucoes
        };
    }

    /// <summary>
    /// Total sales value block. It sums Valor over the raw lists, so returns stay in the total, and
    /// ranks representatives by value with the same raw lists. Returns null when the user may not
    /// see values.
    /// </summary>
    public async Task<BlocoValorDados?> GetVendas()
    {
        // A missing user makes the ?? fall back to true, so the block is shown; only a user whose
        // PermiteVisualizarValor is false gets null.
        if ((SessionSettings.Usuario?.PermiteVisualizarValor ?? true) == false)
            return null;

        // Headline total and its previous-period counterpart; both feed Evolucao for the block's
        // growth figure.
        var valorTotal = VendasProdutos.Sum(x => x.Valor);
        var valorTotalPeriodoAnterior = VendasProdutosPeriodoAnterior.Sum(x => x.Valor);
        
        // The ranking runs on the thread pool; Take keeps the first TAMANHO_RANKINGS entries in
        // the order RankingServices returns them.
        var ranking = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Valor, VirtualDatabase, Vendas, VendasProdutos).Take(TAMANHO_RANKINGS).ToList());
        // Previous-period ranking is not cut, so a representative in the current top six is still
        // found here even if they ranked lower before.
        var rankingAnterior = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Valor, VirtualDatabase, VendasPeriodoAnterior, VendasProdutosPeriodoAnterior).ToList());

        // For each ranked representative, pairs the current value with the previous one matched by
        // Item1.ID and computes that representative's own growth.
        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.Item2);
            // When no previous entry shares the ID, FirstOrDefault yields the default element and
            // its Item2 is what gets converted.
            var valorAnterior = Convert.ToDouble(rankingAnterior.FirstOrDefault(y => y.Item1.ID == x.Item1.ID).Item2);

            return new BlocoValorItem
            {
                Titulo = x.Item1.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.Item2, eFormatoValor.Dinheiro),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.Dinheiro)
            };
        }).ToList();

        // Assembles the block: icon from application resources (null when the key is absent, since
        // TryFindResource with as does not throw), money format and the chart colour parsed from a
        // hex string.
        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconeValor") as ImageSource,
            Titulo = "Valor em vendas",
            Subtitulo = "Incluindo devoluções",
            Valor = Convert.ToDouble(valorTotal),
            Crescimento = CalculadoraKPI.Evolucao(valorTotal, valorTotalPeriodoAnterior),
            FormatoValor = eFormatoValor.Dinheiro,
            Itens = itens,
            CorGrafico = "#FF86B72D".ToBrush(),
            TipoRanking = eTipoRanking.ValorTotal,
            Observacao = "Valor total de vendas (líquido de devoluções) no período."
        };
    }

    /// <summary>
    /// Clients served block: counts distinct clients that bought in each period, using the lists
    /// that may exclude returns, and ranks representatives by the same measure. No permission
    /// check, so it never returns null.
    /// </summary>
    public async Task<BlocoValorDados> GetClientesAtendidos()
    {
        // Distinct client IDs per period; for example sales with ClienteID 5, 5 and 7 count as 2
        // clients.
        var totalDeClientes = VendasSemDevolucao.Select(x => x.ClienteID).Distinct().Count();
        var totalDeClientesPeriodoAnterior = VendasPeriodoAnteriorSemDevolucao.Select(x => x.ClienteID).Distinct().Count();

        // Ranking by client count over the same filtered lists used for the totals, so headline
        // and ranking agree on whether returns count.
        var ranking = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Cliente, VirtualDatabase, VendasSemDevolucao, VendasProdutosSemDevolucao).Take(TAMANHO_RANKINGS).ToList());
        var rankingPeriodoAnterior = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Cliente, VirtualDatabase, VendasPeriodoAnteriorSemDevolucao, VendasProdutosPeriodoAnteriorSemDevolucao).ToList());

        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.Item2);
            var valorAnterior = Convert.ToDouble(rankingPeriodoAnterior.FirstOrDefault(y => y.Item1.ID == x.Item1.ID).Item2 ?? 0);

            return new BlocoValorItem
            {
                Titulo = x.Item1.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.Item2, eFormatoValor.Numerico),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.Numerico)
            };
        });

        // itens is a deferred Select here; ToList in the initializer is what actually runs the
        // lambda for each ranked entry.
        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconeClientes") as ImageSource,
            Titulo = "Clientes Atendidos",
            Valor = Convert.ToDouble(totalDeClientes),
            Crescimento = CalculadoraKPI.Evolucao(totalDeClientes, totalDeClientesPeriodoAnterior),
            FormatoValor = eFormatoValor.Numerico,
            Itens = itens.ToList(),
            CorGrafico = "#FF0BA8DA".ToBrush(),
            TipoRanking = eTipoRanking.ClientesAtendidos,
            Observacao = "Clientes que realizaram pelo menos um pedido no período."
        };
    }

    /// <summary>
    /// Clients opened block: unlike the other blocks it does not use the sale lists at all, asking
    /// AberturaClientesServices for the totals and the per-representative counts of each period.
    /// </summary>
    public async Task<BlocoValorDados> GetClientesAbertos()
    {
        // Total opened in each period, computed from the database and the period boundaries with
        // the third argument false.
        var totalDeClientesAbertos = await Task.Run(() => AberturasEPerdas.AberturaClientes.AberturaClientesServices.GetTotalAberto(VirtualDatabase, Periodo, false));
        var totalDeClientesAbertosPeriodoAnterior = await Task.Run(() => AberturasEPerdas.AberturaClientes.AberturaClientesServices.GetTotalAberto(VirtualDatabase, PeriodoAnterior, false));

        // Task.Run with an async lambda unwraps the inner task, so the await returns the list;
        // results are ordered by totalClientesAbertos descending before taking the top entries.
        var ranking = await Task.Run(async () => (await AberturasEPerdas.AberturaClientes.AberturaClientesServices.GetTotalAbertoPorEntidade(new Representante(VirtualDatabase), VirtualDatabase, Periodo)).OrderByDescending(x => x.totalClientesAbertos).Take(TAMANHO_RANKINGS).ToList());
        var rankingPeriodoAnterior = await Task.Run(async () => (await AberturasEPerdas.AberturaClientes.AberturaClientesServices.GetTotalAbertoPorEntidade(new Representante(VirtualDatabase), VirtualDatabase, PeriodoAnterior)).OrderByDescending(x => x.totalClientesAbertos).ToList());

        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.totalClientesAbertos);
            // Previous count is matched by entidade.ID; unlike the other blocks there is no ?? 0
            // fallback on this value.
            var valorAnterior = Convert.ToDouble(rankingPeriodoAnterior.FirstOrDefault(y => y.entidade.ID == x.entidade.ID).totalClientesAbertos);

            return new BlocoValorItem
            {
                Titulo = x.entidade.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.totalClientesAbertos, eFormatoValor.Numerico),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.Numerico)
            };
        });

        // The chart brush comes from the AtividadeNovo resource rather than a hex string, so it is
        // null if that resource is missing.
        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconeClientesAbertos") as ImageSource,
            Titulo = "Clientes Abertos",
            Valor = Convert.ToDouble(totalDeClientesAbertos),
            Crescimento = CalculadoraKPI.Evolucao(totalDeClientesAbertos, totalDeClientesAbertosPeriodoAnterior),
            FormatoValor = eFormatoValor.Numerico,
            Itens = itens.ToList(),
            CorGrafico = Application.Current.TryFindResource("AtividadeNovo") as Brush,
            TipoRanking = eTipoRanking.ClientesAbertos,
            Observacao = "Clientes que foram abertos no período."
        };
    }

    /// <summary>
    /// Orders block: one order per sale row in the lists that may exclude returns, with
    /// representatives ranked by order count.
    /// </summary>
    public async Task<BlocoValorDados> GetPedidos()
    {
        // Count of sale rows, not of product lines; for example three sales with five products
        // each give 3.
        var totalDePedidos = VendasSemDevolucao.Count;
        var totalDePedidosPeriodoAnterior = VendasPeriodoAnteriorSemDevolucao.Count;

        var ranking = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Pedido, VirtualDatabase, VendasSemDevolucao, VendasProdutosSemDevolucao).Take(TAMANHO_RANKINGS).ToList());
        var rankingPeriodoAnterior = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Pedido, VirtualDatabase, VendasPeriodoAnteriorSemDevolucao, VendasProdutosPeriodoAnteriorSemDevolucao).ToList());

        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.Item2);
            var valorAnterior = Convert.ToDouble(rankingPeriodoAnterior.FirstOrDefault(y => y.Item1.ID == x.Item1.ID).Item2 ?? 0);

            return new BlocoValorItem
            {
                Titulo = x.Item1.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.Item2, eFormatoValor.Numerico),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.Numerico)
            };
        });

        // Numeric format, so the order counts are shown without currency formatting.
        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconePedidos") as ImageSource,
            Titulo = "Pedidos realizados",
            Valor = Convert.ToDouble(totalDePedidos),
            Crescimento = CalculadoraKPI.Evolucao(totalDePedidos, totalDePedidosPeriodoAnterior),
            FormatoValor = eFormatoValor.Numerico,
            Itens = itens.ToList(),
            CorGrafico = "#FF00AF7A".ToBrush(),
            TipoRanking = eTipoRanking.PedidosRealizados,
            Observacao = "Pedidos realizados no período. Devoluções não são contabilizadas."
        };
    }

    /// <summary>
    /// Average ticket block, hidden under the same value permission as the sales value block. It
    /// uses the lists that may exclude returns, so value and order count both leave returns out
    /// when the factory was told to abate them.
    /// </summary>
    public async Task<BlocoValorDados?> GetTicketMedio()
    {
        if ((SessionSettings.Usuario?.PermiteVisualizarValor ?? true) == false)
            return null;

        // Ticket is worked out by CalculadoraKPI from the summed product values and the number of
        // sales of the same period, so the sum and the count come from matching lists.
        var ticketMedioGeral = CalculadoraKPI.TicketMedio(VendasProdutosSemDevolucao.Sum(x => x.Valor), VendasSemDevolucao.Count);
        var ticketMedioGeralPeriodoAnterior = CalculadoraKPI.TicketMedio(VendasProdutosPeriodoAnteriorSemDevolucao.Sum(x => x.Valor), VendasPeriodoAnteriorSemDevolucao.Count);

        // Ranking by average ticket per representative, computed by RankingServices from the same
        // filtered lists.
        var ranking = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.TicketMedio, VirtualDatabase, VendasSemDevolucao, VendasProdutosSemDevolucao).Take(TAMANHO_RANKINGS).ToList());
        var rankingPeriodoAnterior = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.TicketMedio, VirtualDatabase, VendasPeriodoAnteriorSemDevolucao, VendasProdutosPeriodoAnteriorSemDevolucao).ToList());

        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.Item2);
            var valorAnterior = Convert.ToDouble(rankingPeriodoAnterior.FirstOrDefault(y => y.Item1.ID == x.Item1.ID).Item2 ?? 0);

            return new BlocoValorItem
            {
                Titulo = x.Item1.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.Item2, eFormatoValor.Dinheiro),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.Dinheiro)
            };
        });

        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconeTicketMedio") as ImageSource,
            Titulo = "Ticket Médio",
            Valor = Convert.ToDouble(ticketMedioGeral),
            Crescimento = CalculadoraKPI.Evolucao(ticketMedioGeral, ticketMedioGeralPeriodoAnterior),
            FormatoValor = eFormatoValor.Dinheiro,
            Itens = itens.ToList(),
            CorGrafico = "#FF33C4B5".ToBrush(),
            TipoRanking = eTipoRanking.TicketMedio,
            Observacao = "Valor médio de cada pedido realizado no período. Devoluções não são contabilizadas."
        };
    }

    /// <summary>
    /// Profitability block, gated by PermiteVisualizarRentabilidade with a missing user treated as
    /// allowed. Totals and rankings use the raw lists, so the deveAbaterDevolucoes choice has no
    /// effect on this block.
    /// </summary>
    public async Task<BlocoValorDados?> GetRentabilidade()
    {
        if ((SessionSettings.Usuario?.PermiteVisualizarRentabilidade ?? true) == false)
            return null;

        // Sum of Rentabilidade over every product line of each period, returns included in the raw
        // lists.
        var rentabilidadeTotal = VendasProdutos.Sum(x => x.Rentabilidade);
        var rentabilidadeTotalPeriodoAnterior = VendasProdutosPeriodoAnterior.Sum(x => x.Rentabilidade);

        var ranking = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Rentabilidade, VirtualDatabase, Vendas, VendasProdutos).Take(TAMANHO_RANKINGS).ToList());
        var rankingPeriodoAnterior = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Rentabilidade, VirtualDatabase, VendasPeriodoAnterior, VendasProdutosPeriodoAnterior).ToList());

        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.Item2);
            var valorAnterior = Convert.ToDouble(rankingPeriodoAnterior.FirstOrDefault(y => y.Item1.ID == x.Item1.ID).Item2 ?? 0);

            return new BlocoValorItem
            {
                Titulo = x.Item1.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.Item2, eFormatoValor.Dinheiro),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.Dinheiro)
            };
        });

        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconeRentabilidade") as ImageSource,
            Titulo = "Rentabilidade total",
            Valor = Convert.ToDouble(rentabilidadeTotal),
            Crescimento = CalculadoraKPI.Evolucao(rentabilidadeTotal, rentabilidadeTotalPeriodoAnterior),
            FormatoValor = eFormatoValor.Dinheiro,
            Itens = itens.ToList(),
            CorGrafico = "#FF33C463".ToBrush(),
            TipoRanking = eTipoRanking.RentabilidadeTotal,
            Observacao = "Rentabilidade total no período, abatendo devoluções."
        };
    }

    /// <summary>
    /// Margin block; needs both the value and the profitability permission, returning null as soon
    /// as either check fails for a logged-in user.
    /// </summary>
    public async Task<BlocoValorDados?> GetMargem()
    {
        if ((SessionSettings.Usuario?.PermiteVisualizarValor ?? true) == false)
            return null;

        if ((SessionSettings.Usuario?.PermiteVisualizarRentabilidade ?? true) == false)
            return null;

        // Margin is derived by CalculadoraKPI from total value and total profitability of the raw
        // lists; both sums must come from the same list so the ratio matches the block's note.
        var margemGeral = CalculadoraKPI.Margem(VendasProdutos.Sum(x => x.Valor), VendasProdutos.Sum(x => x.Rentabilidade));
        var margemGeralPeriodoAnterior = CalculadoraKPI.Margem(VendasProdutosPeriodoAnterior.Sum(x => x.Valor), VendasProdutosPeriodoAnterior.Sum(x => x.Rentabilidade));

        // Ranking by margin per representative, also over the raw lists.
        var ranking = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Margem, VirtualDatabase, Vendas, VendasProdutos).Take(TAMANHO_RANKINGS).ToList());
        var rankingPeriodoAnterior = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Margem, VirtualDatabase, VendasPeriodoAnterior, VendasProdutosPeriodoAnterior).ToList());

        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.Item2);
            var valorAnterior = Convert.ToDouble(rankingPeriodoAnterior.FirstOrDefault(y => y.Item1.ID == x.Item1.ID).Item2 ?? 0);

            // Both current and previous values use the one-decimal percentage format, matching the
            // block's FormatoValor.
            return new BlocoValorItem
            {
                Titulo = x.Item1.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.Item2, eFormatoValor.PercentualUmaCasa),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.PercentualUmaCasa)
            };
        });

        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconeMargem") as ImageSource,
            Titulo = "Margem",
            Valor = Convert.ToDouble(margemGeral),
            Crescimento = CalculadoraKPI.Evolucao(margemGeral, margemGeralPeriodoAnterior),
            FormatoValor = eFormatoValor.PercentualUmaCasa,
            Itens = itens.ToList(),
            CorGrafico = "#FF0089E1".ToBrush(),
            TipoRanking = eTipoRanking.Margem,
            Observacao = "Rentabilidade dividida pelo valor total."
        };
    }

    /// <summary>
    /// Product mix block: counts the distinct products sold in each period from the lists that may
    /// exclude returns, with representatives ranked by how many different products they sold.
    /// </summary>
    public async Task<BlocoValorDados> GetProdutos()
    {
        // DistinctBy on ProdutoID keeps one line per product; for example lines for products 4, 4
        // and 9 count as 2.
        var produtosVendidos = VendasProdutosSemDevolucao.DistinctBy(x => x.ProdutoID).Count();
        var produtosVendidosPeriodoAnterior = VendasProdutosPeriodoAnteriorSemDevolucao.DistinctBy(x => x.ProdutoID).Count();

        // Ranking by product count per representative over the same filtered lists as the totals.
        var ranking = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Produto, VirtualDatabase, VendasSemDevolucao, VendasProdutosSemDevolucao).Take(TAMANHO_RANKINGS).ToList());
        var rankingPeriodoAnterior = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Produto, VirtualDatabase, VendasPeriodoAnteriorSemDevolucao, VendasProdutosPeriodoAnteriorSemDevolucao).ToList());

        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.Item2);
            var valorAnterior = Convert.ToDouble(rankingPeriodoAnterior.FirstOrDefault(y => y.Item1.ID == x.Item1.ID).Item2 ?? 0);

            return new BlocoValorItem
            {
                Titulo = x.Item1.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.Item2, eFormatoValor.Numerico),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.Numerico)
            };
        });

        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconeProdutos") as ImageSource,
            Titulo = "Mix de Produtos",
            Valor = Convert.ToDouble(produtosVendidos),
            Crescimento = CalculadoraKPI.Evolucao(produtosVendidos, produtosVendidosPeriodoAnterior),
            FormatoValor = eFormatoValor.Numerico,
            Itens = itens.ToList(),
            CorGrafico = "#FF34A6B5".ToBrush(),
            TipoRanking = eTipoRanking.MixDeProdutos,
            Observacao = "Quantidade de produtos diferentes vendidos no período. Produtos em devoluções não são contabilizados."
        };
    }

    /// <summary>
    /// Cities block: counts distinct cities of the clients that bought in each period, using the
    /// lists that may exclude returns, and ranks representatives by city count.
    /// </summary>
    public async Task<BlocoValorDados> GetCidades()
    {
        // Inner join of sales to VirtualDatabase.ClientesForaPeriodo on client ID, then distinct
        // CidadeID. A sale whose client is not in that collection adds no city; for example
        // clients 1 and 2 in city 10 plus an unmatched client 3 give 1.
        var cidades = VendasSemDevolucao.Join(this.VirtualDatabase.ClientesForaPeriodo, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => cliente.CidadeID).Distinct().Count();
        var cidadesPeriodoAnterior = VendasPeriodoAnteriorSemDevolucao.Join(this.VirtualDatabase.ClientesForaPeriodo, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => cliente.CidadeID).Distinct().Count();

        // Ranking by cities served per representative; RankingServices receives the filtered lists
        // and the database, not the joined city list above.
        var ranking = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Cidade, VirtualDatabase, VendasSemDevolucao, VendasProdutosSemDevolucao).Take(TAMANHO_RANKINGS).ToList());
        var rankingPeriodoAnterior = await Task.Run(() => RankingServices.GetRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Cidade, VirtualDatabase, VendasPeriodoAnteriorSemDevolucao, VendasProdutosPeriodoAnteriorSemDevolucao).ToList());

        var itens = ranking.Select(x =>
        {
            var valor = Convert.ToDouble(x.Item2);
            var valorAnterior = Convert.ToDouble(rankingPeriodoAnterior.FirstOrDefault(y => y.Item1.ID == x.Item1.ID).Item2 ?? 0);

            return new BlocoValorItem
            {
                Titulo = x.Item1.Nome,
                Valor = valor,
                Crescimento = CalculadoraKPI.Evolucao(valor, valorAnterior),
                ValorFormatado = FormatoValorHelpers.GetValorFormatado(x.Item2, eFormatoValor.Numerico),
                ValorFormatadoAnterior = FormatoValorHelpers.GetValorFormatado(valorAnterior, eFormatoValor.Numerico)
            };
        });

        // The headline is the number of distinct cities for the whole period, not a sum of the
        // ranked representatives, since one city can be served by several of them.
        return new BlocoValorDados
        {
            Imagem = Application.Current.TryFindResource("IconeCidades") as ImageSource,
            Titulo = "Cidades Atendidas",
            Valor = Convert.ToDouble(cidades),
            Crescimento = CalculadoraKPI.Evolucao(cidades, cidadesPeriodoAnterior),
            FormatoValor = eFormatoValor.Numerico,
            Itens = itens.ToList(),
            CorGrafico = "#FF91AA00".ToBrush(),
            TipoRanking = eTipoRanking.CidadesAtendidas,
            Observacao = "Quantidade de cidades diferentes atendidas no período. Devoluções não são contabilizadas."
        };
    }
}
