/*
 * Builds time series and comparisons of sales-derived totals for an element. Each method first
 * asks the element for a dictionary of totals keyed by Periodo, then walks the periods produced by
 * mapping each day of a date range through getPeriodo, or a given calendar list. A period with no
 * total gets zero, so every period gets an entry even when no sale falls in it. Most methods are
 * iterators, so their argument checks run only when enumeration begins.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Services;

public static class EvolucaoServices
{
    /// <summary>
    /// Totals are computed per filter entity for each period, and entities whose total is zero are
    /// dropped. The remaining keys from both periods are merged and ordered, and an entity present
    /// on only one side gets a zero for the other. For example, an entity with 100 in periodo1 and
    /// nothing in periodo2 yields valorPeriodo1 = 100, valorPeriodo2 = zero, and Evolucao(zero,
    /// 100).
    /// </summary>
    public static IEnumerable<(Entidade Elemento, EvolucaoItemComparacao EvolucaoItemComparacao)> GetEvolucaoPeriodos(
        eTipoSelecao tipoElemento,
        eTipoSelecao tipoValor,
        Periodo periodo1,
        Periodo periodo2,
        Database database
    )
    {
        var elementoFiltro = ElementoFactory.GetElementoFiltro(tipoElemento, database);
        var elementoValor = ElementoFactory.GetElemento(tipoValor, database);

        // Convert.ChangeType gives the zero the element's own runtime type, so a missing side and
        // a real total are passed to Evolucao as the same type.
        var valorZero = Convert.ChangeType(0, elementoValor.Type);
        var itensPeriodo1 = elementoValor
            .GetTotalPorEntidade(elementoFiltro, periodo1.Inicial, periodo1.Final)
            .Where(x => Convert.ToDouble(x.Value) != 0)
            .Select(x => new { Elemento = x.Key, Valor = x.Value })
            .ToDictionary(x => x.Elemento, x => x.Valor);

        var itensPeriodo2 = elementoValor
            .GetTotalPorEntidade(elementoFiltro, periodo2.Inicial, periodo2.Final)
            .Where(x => Convert.ToDouble(x.Value) != 0)
            .Select(x => new { Elemento = x.Key, Valor = x.Value })
            .ToDictionary(x => x.Elemento, x => x.Valor);

        // An entity appears once even if it has totals in both periods.
        var elementos = itensPeriodo1
            .Select(x => x.Key)
            .Union(itensPeriodo2.Select(x => x.Key))
            .Distinct()
            .OrderBy(x => x);

        foreach (var elemento in elementos)
        {
            var valorPeriodo1 = itensPeriodo1.ContainsKey(elemento) ? itensPeriodo1[elemento] : valorZero;
            var valorPeriodo2 = itensPeriodo2.ContainsKey(elemento) ? itensPeriodo2[elemento] : valorZero;
            // The second period is passed first and the first period second.
            var valorVariacao = CalculadoraKPI.Evolucao(valorPeriodo2, valorPeriodo1);
            yield return (elemento, new EvolucaoItemComparacao(periodo1, valorPeriodo1, periodo2, valorPeriodo2, valorVariacao));
        }
    }

    /// <summary>
    /// Returns one value per period, with no running total and with the element's filters applied.
    /// </summary>
    public static IEnumerable<(Periodo periodo, decimal valor)> GetEvolucao(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal, Func<DateOnly, Periodo> getPeriodo, IElemento elemento)
    {
        return GetEvolucao(virtualDatabase, dataInicial, dataFinal, getPeriodo, elemento, false, false);
    }

    public static IEnumerable<(Periodo periodo, decimal valor)> GetEvolucao(
        Database virtualDatabase,
        DateOnly dataInicial,
        DateOnly dataFinal,
        Func<DateOnly, Periodo> getPeriodo,
        IElemento elemento,
        bool acumulaResultados,
        bool ignorarFiltros
    )
    {
        if (virtualDatabase is null)
        {
            throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
        }

        Dictionary<Periodo, dynamic> periodosValores;
        // With ignorarFiltros, every sale whose Emissao falls in the inclusive date range is taken
        // from TodasVendas and joined to its product lines by VendaID. The element then totals
        // these lists instead of running its own date query.
        if (ignorarFiltros)
        {
            var vendas = virtualDatabase.TodasVendas.Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal).ToList();

            var vendasProdutos = vendas
                .Join(virtualDatabase.TodasVendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => vendaProduto)
                .ToList();

            periodosValores = elemento.GetTotalPorPeriodo(getPeriodo, vendas, vendasProdutos);
        }
        else
        {
            periodosValores = elemento.GetTotalPorPeriodo(getPeriodo, dataInicial, dataFinal);
        }

        // Several days collapse to one period after Distinct. For example, with monthly periods,
        // Jan 15 to Mar 10 gives three entries.
        var todosOsPeriodos = dataInicial.RangeDias(dataFinal)
            .Select(getPeriodo)
            .Distinct()
            .ToArray();

        var acumulado = 0m;
        for (var i = 0; i < todosOsPeriodos.Length; i++)
        {
            var periodo = todosOsPeriodos[i];
            // Periods with no total yield 0 rather than being skipped.
            var valor = periodosValores.ContainsKey(periodo) ? Convert.ToDecimal(periodosValores[periodo]) : 0;

            // The running total adds each value before yielding, so values 10, 0 and 5 come out as
            // 10, 10 and 15.
            if (acumulaResultados)
            {
                acumulado += (decimal)valor;
                yield return (periodo, acumulado);
            }
            else
            {
                yield return (periodo, valor);
            }
        }
    }

    /// <summary>
    /// Totals come only from the supplied lists. The dates only decide which periods are listed, so
    /// sales outside the range never show up unless their period is in the list.
    /// </summary>
    public static IEnumerable<(Periodo periodo, decimal valor)> GetEvolucao(List<Venda> vendas, List<VendaProduto> vendasProdutos, Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial,
        DateOnly dataFinal, IElemento elemento)
    {
        // This check runs on first enumeration, not at the call.
        ArgumentNullExceptionExtensions.ThrowIfNull(vendas, vendasProdutos, getPeriodo, elemento);

        var periodosValores = elemento.GetTotalPorPeriodo(getPeriodo, vendas, vendasProdutos);

        var todosOsPeriodos = dataInicial.RangeDias(dataFinal)
            .Select(getPeriodo)
            .Distinct()
            .ToArray();

        for (var i = 0; i < todosOsPeriodos.Length; i++)
        {
            var periodo = todosOsPeriodos[i];
            var valor = periodosValores.ContainsKey(periodo) ? Convert.ToDecimal(periodosValores[periodo]) : 0;
            yield return (periodo, valor);
        }
    }

    /// <summary>
    /// Totals come from the supplied lists, and the date range only shapes the list of periods.
    /// </summary>
    public static IEnumerable<(Periodo periodo, decimal valor)> GetEvolucao(
        Database virtualDatabase,
        DateOnly dataInicial,
        DateOnly dataFinal,
        List<Venda> vendas,
        List<VendaProduto> vendasProdutos,
        Func<DateOnly, Periodo> getPeriodo,
        IElemento elemento)
    {
        if (virtualDatabase is null)
        {
            throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
        }

        var periodosValores = elemento.GetTotalPorPeriodo(getPeriodo, vendas, vendasProdutos);

        var todosOsPeriodos = dataInicial.RangeDias(dataFinal)
            .Select(getPeriodo)
            .Distinct()
            .ToArray();

        for (var i = 0; i < todosOsPeriodos.Length; i++)
        {
            var periodo = todosOsPeriodos[i];
            var valor = periodosValores.ContainsKey(periodo) ? Convert.ToDecimal(periodosValores[periodo]) : 0;
            yield return (periodo, valor);
        }
    }

    /// <summary>
    /// Yields a running total as double for each period. Max returns null when the dictionary is
    /// empty, and then nothing is yielded.
    /// </summary>
    public static IEnumerable<(Periodo periodo, double valorAcumulado)> GetEvolucaoAcumulada(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal, Func<DateOnly, Periodo> getPeriodo, IElemento elemento)
    {
        if (virtualDatabase is null)
        {
            throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
        }

        var periodosValores = elemento.GetTotalPorPeriodo(getPeriodo, dataInicial, dataFinal);
        var todosOsPeriodos = dataInicial.RangeDias(dataFinal)
            .Select(getPeriodo)
            .Distinct()
            .ToArray();

        var ultimaData = periodosValores.Max(x => x.Key);
        if (ultimaData is not null)
        {
            var valorAcumulado = 0.0;
            for (var i = 0; i < todosOsPeriodos.Length; i++)
            {
                var periodo = todosOsPeriodos[i];
                // A period that starts after the latest period with a total adds nothing. For
                // example, with Jan 10, Feb 5 and periods up to Apr, the output is 10, 15, 15, 15.
                if (periodo.Inicial <= ultimaData.Inicial)
                {
                    var valor = (double)(periodosValores.ContainsKey(periodo) ? periodosValores[periodo] : 0);
                    valorAcumulado += valor;
                }

                yield return (periodo, valorAcumulado);
            }
        }
    }

    public static IEnumerable<EvolucaoItemComAno> GetEvolucaoComAno(
        Database virtualDatabase,
        IList<PeriodoCalendario> todosOsPeriodos,
        IElemento elemento)
    {
        return GetEvolucaoComAno(virtualDatabase, todosOsPeriodos, elemento, true);
    }

    /// <summary>
    /// Yields rows only for calendar periods that start between the period containing
    /// DataInicialSelecionada and DataFinalSelecionada. Each row pairs a period with its total, the
    /// previous list item's total and the year-ago total.
    /// </summary>
    public static IEnumerable<EvolucaoItemComAno> GetEvolucaoComAno(
        Database virtualDatabase,
        IList<PeriodoCalendario> todosOsPeriodos,
        IElemento elemento,
        bool permiteEvolucaoAnoAnterior)
    {
        ArgumentNullException.ThrowIfNull(virtualDatabase);

        // An empty list ends enumeration quietly, without the lookup that would otherwise throw.
        if (!todosOsPeriodos.Any())
        {
            yield break;
        }

        // The selected start date must fall inside some listed period, or an exception is thrown.
        var periodo = todosOsPeriodos.FirstOrDefault(periodo =>
            periodo.Inicial <= virtualDatabase.DataInicialSelecionada && periodo.Final >= virtualDatabase.DataInicialSelecionada);
        if (periodo is null)
        {
            throw new ArgumentException("Nenhum período encontrado");
        }

        // Pega os valores dos períodos que serão exibidos no relatório mais um ano antes (no mínimo) para avaliar os valores dos periodos anteriores (caso seja evolução ou relatório comparativo)
        var dataInicial = periodo.Inicial;
        var dataFinal = virtualDatabase.DataFinalSelecionada;
        // The query starts a year before the first shown period, so year-ago lookups find data.
        // The keys are built by that period's GetPeriodoFromData.
        var periodosValores = elemento.GetTotalPorPeriodo(periodo.GetPeriodoFromData, dataInicial.AddYears(-1), dataFinal);

        for (var i = 0; i < todosOsPeriodos.Count; i++)
        {
            var itemCalendario = todosOsPeriodos[i];
            // Items before dataInicial are not yielded, but they still act as the previous item
            // for the first yielded row.
            if (itemCalendario.Inicial >= dataInicial && itemCalendario.Inicial <= dataFinal)
            {
                var valor = periodosValores.ContainsKey(itemCalendario) ? periodosValores[itemCalendario] : 0;

                // The previous period is the preceding list item, not a date computation, and at
                // index 0 it is null.
                var itemPeriodoAnterior = i == 0 ? null : todosOsPeriodos[i - 1];
                var valorPeriodoAnterior = GetValorPeriodoAnterior(itemPeriodoAnterior, periodosValores);

                var itemPeriodoAnoAnterior = itemCalendario.GetPeriodoAnoAnterior();
                // The year-ago value is null when the feature is off or when that period ends
                // before PeriodoPermitido.Inicial. Null here differs from 0, which means no sales.
                dynamic valorPeriodoAnoAnterior = permiteEvolucaoAnoAnterior && itemPeriodoAnoAnterior.Final >= virtualDatabase.PeriodoPermitido.Inicial ? GetValorPeriodoAnterior(itemPeriodoAnoAnterior, periodosValores) : null; // Se ano anterior ao inicio da database, não busca

                yield return new EvolucaoItemComAno(
                    itemCalendario, valor, itemPeriodoAnterior, valorPeriodoAnterior, (float)CalculadoraKPI.Evolucao(valor, valorPeriodoAnterior), itemPeriodoAnoAnterior, valorPeriodoAnoAnterior, (float)CalculadoraKPI.Evolucao(valor, valorPeriodoAnoAnterior));
            }
        }
    }

    /// <summary>
    /// Returns null when there is no period, 0 when the period has no total, and otherwise the
    /// stored total.
    /// </summary>
    private static dynamic? GetValorPeriodoAnterior(Periodo? periodoAnterior, Dictionary<Periodo, dynamic> periodosValores)
    {
        if (periodoAnterior is null)
        {
            return null;
        }

        if (!periodosValores.ContainsKey(periodoAnterior))
        {
            return 0;
        }

        return periodosValores[periodoAnterior];
    }

    /// <summary>
    /// Totals sales outside the selected period by the period of each sale's Emissao. Product lines
    /// are joined to their sale by VendaID, and each group is valued by RelatorioServices for
    /// tipoValor. Grouping makes the dictionary keys unique.
    /// </summary>
    private static Dictionary<Periodo, dynamic> GetPeriodoValor(Database virtualDatabase, eTipoSelecao tipoValor, Func<DateOnly, Periodo> getPeriodo)
    {
        return virtualDatabase.VendasProdutoForaPeriodo.Join(virtualDatabase.VendasForaPeriodo, vendasProduto => vendasProduto.VendaID,
                vendas => vendas.ID,
                (vendasProduto, vendas) => new { vendasProduto, vendas })
            .GroupBy(a => getPeriodo(a.vendas.Emissao), a => a.vendasProduto)
            .Select(g => new { g, Valores = g.Select(s => s) })
            .Select(a => new { a.g.Key, Valor = RelatorioServices.GetValorTotalFromVendaProduto(a.Valores, tipoValor) })
            .OrderBy(a => a.Key)
            .Select(a => new { Periodo = a.Key, a.Valor })
            .ToDictionary(x => x.Periodo, x => x.Valor);
    }
}
