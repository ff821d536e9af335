/*
 * Forecasts an element's final total for a calendar period whose end matches the database's
 * permitted end. GetPrevisaoAsync first rejects elements and periods that can't be forecast, then
 * tries the intelligent forecast and uses the simple one only when that returns null. The
 * intelligent path runs a chain of guards, then scales the current trailing-year daily average by
 * how the rest of the year-ago period compared with the year before it. It then adds that daily
 * rate, times the days left, to the current total. The weekend-sales flag is cached in a static
 * field shared by all calls.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Services
{
  public static class PrevisaoServices
  {
    /// <summary>
    /// Null until the first intelligent forecast reaches the weekend check. After that it is never
    /// recomputed, even when later calls pass a different Database.
    /// </summary>
    private static bool? _possuiVendasFinalDeSemana;

    private static bool PossuiVendasFinalDeSemana(Database database)
    {
      if (_possuiVendasFinalDeSemana.HasValue)
        return _possuiVendasFinalDeSemana.Value;

      var umAnoAtras = DateTime.Today.AddYears(-1).ToDateOnly();
      var vendasUltimoAno = database.TodasVendas.Where(x => x.Emissao >= umAnoAtras);
      var qtdVendasUltimoAno = vendasUltimoAno.Count();
      var qtdVendasUltimoAnoNoFinalDeSemana = vendasUltimoAno.Count(x => x.Emissao.DayOfWeek == DayOfWeek.Saturday || x.Emissao.DayOfWeek == DayOfWeek.Sunday);

      // Weekends count as sale days when more than 10% of last year's sales fall on them; for
      // example, 150 of 1000 gives 0.15, which is true. With no sales at all, 0/0 as double is
      // NaN, which compares false.
      _possuiVendasFinalDeSemana = (double)qtdVendasUltimoAnoNoFinalDeSemana / (double)qtdVendasUltimoAno > 0.1;
      return _possuiVendasFinalDeSemana.Value;
    }

    /// <summary>
    /// Returns a null forecast tagged SemPrevisao when gated out. Otherwise the tag says which
    /// method produced the value.
    /// </summary>
    public static async Task<(decimal? previsao, eTipoPrevisao tipo)> GetPrevisaoAsync(
      PeriodoCalendario periodo,
      decimal totalnoPeriodo,
      IElemento elementoValor,
      Database virtualDatabase)
    {      
      if (!ElementoAplicavelParaPrevisao(elementoValor))
        return (null, eTipoPrevisao.SemPrevisao);

      if (!PeriodoDentroIntervaloPrevisao(virtualDatabase, periodo))
        return (null, eTipoPrevisao.SemPrevisao);

      var previsaoInteligente = await GetPrevisaoInteligenteAsync(periodo, totalnoPeriodo, elementoValor, virtualDatabase);
      if (previsaoInteligente != null)
        return (previsaoInteligente, eTipoPrevisao.Inteligente);      

      return (GetPrevisaoSimples(periodo, totalnoPeriodo, elementoValor), eTipoPrevisao.Simples);
    }

    private static decimal GetPrevisaoSimples(PeriodoCalendario periodo, decimal totalPeriodo, IElemento elementoValor)
    {
      var periodoAnoAnterior = periodo.GetPeriodoAnoAnterior();
      // The period just before last year's matching period, found from the day before its start.
      var periodoAnoRetrasado = periodoAnoAnterior.GetPeriodoFromData(periodoAnoAnterior.Inicial.AddDays(-1));

      var totalPeriodoAnoAnterior = elementoValor.GetTotal(periodoAnoAnterior.Inicial, periodoAnoAnterior.Final);
      var totalPeriodoAnoRetrasado = elementoValor.GetTotal(periodoAnoRetrasado.Inicial, periodoAnoRetrasado.Final);

      // Year-ago total minus the total of the period before it. A zero earlier total turns the
      // adjustment off.
      double variacaoDoMesAnterior = totalPeriodoAnoRetrasado != 0 ? (totalPeriodoAnoAnterior - totalPeriodoAnoRetrasado) : 0;

      var periodoAnterior = periodo.GetPeriodoFromData(periodo.Inicial.AddDays(-1));

      var somatorioTotalMesAnterior = Convert.ToDecimal(elementoValor.GetTotal(periodoAnterior.Inicial, periodoAnterior.Final) + variacaoDoMesAnterior);

      // Adds that change to the previous period's total and never returns less than what is
      // already in the period. For example, previous 100, year-ago 120 and before that 110 give
      // 110; with 130 already made, 130 is returned.
      return somatorioTotalMesAnterior < totalPeriodo ? totalPeriodo : somatorioTotalMesAnterior;
    }

    public static async Task<decimal?> GetPrevisaoInteligenteAsync(
      PeriodoCalendario periodo,
      decimal totalnoPeriodo,
      IElemento elementoValor,
      Database virtualDatabase)
    {
      #region Validações Para Não Realizar Calculo Inteligente
      if (EhPeriodoDiferenteDoPermitido(virtualDatabase, periodo))
        return default;

      if (EhBaseDesatualizada(virtualDatabase))
        return default;

      if (PossuiPoucosDiasUteis(periodo))
        return default;

      if (PossuiHistoricoCurto(virtualDatabase))
        return default;

      if (EhTotalNoPeriodoMuitoPequeno(totalnoPeriodo))
        return default;

      if (PossuiPoucosDiasComVendas(virtualDatabase, periodo))
        return default;
      #endregion

      var ultimoDiaValidoCalculo = periodo.GetUltimoDiaPossivelPeriodo(periodo.Final);

      // For a period of Jan 1–31 ending on Jan 15, 2024, part 1 runs from Feb 1, 2022 to Jan 15,
      // 2023, and part 2 from Jan 16 to Jan 31, 2023.
      var periodoAnteriorParte1 = new Periodo(ultimoDiaValidoCalculo.AddDays(1).AddYears(-2), periodo.Final.AddYears(-1));
      var periodoAnteriorParte2 = new Periodo(periodo.Final.AddYears(-1).AddDays(1), ultimoDiaValidoCalculo.AddYears(-1));

      // Part 1 needs history reaching back about two years from the period's end.
      if (virtualDatabase.PeriodoPermitido.Inicial > periodoAnteriorParte1.Inicial)
        return default;

      var possuiVendasFinalDeSemana = PossuiVendasFinalDeSemana(virtualDatabase);

      // The trailing year up to the current end; in the example, Feb 1, 2023 to Jan 15, 2024.
      var periodoAtualParte1 = new Periodo(ultimoDiaValidoCalculo.AddDays(1).AddYears(-1), periodo.Final);

      // The three averages run concurrently and count working days only when weekends aren't sale
      // days.
      var mediaVendasPeriodoAtual = Task.Run(() => MediaVendasPorDia(periodoAtualParte1, elementoValor, !possuiVendasFinalDeSemana));
      var mediaVendasAnoAnteriorParte1 = Task.Run(() => MediaVendasPorDia(periodoAnteriorParte1, elementoValor, !possuiVendasFinalDeSemana));
      var mediaVendasAnoAnteriorParte2 = Task.Run(() => MediaVendasPorDia(periodoAnteriorParte2, elementoValor, !possuiVendasFinalDeSemana));

      if (await mediaVendasPeriodoAtual == 0)
        return default;

      if (await mediaVendasAnoAnteriorParte1 == 0)
        return default;

      // With no year-ago sales in the remaining stretch, nothing is projected and the current
      // total stands.
      if (await mediaVendasAnoAnteriorParte2 == 0)
        return totalnoPeriodo;

      // The ratio is capped at 2. For example, part 1 at 50 a day and part 2 at 60 give 1.2, so a
      // current average of 55 becomes 66 a day.
      var evolucaoPartesPeriodoAnterior = Math.Min((await mediaVendasAnoAnteriorParte2 / await mediaVendasAnoAnteriorParte1).Value, 2);
      var previsaoEvolucaoDoPeriodo = await mediaVendasPeriodoAtual * evolucaoPartesPeriodoAnterior;

      // The days from the current end date to the period's last possible day are projected,
      // counting weekends only when the averages are per calendar day.
      var mediaPartesProximoPeriodo = (decimal)(possuiVendasFinalDeSemana
        ? periodo.Final.DiasAte(periodo.GetUltimoDiaPossivelPeriodo(periodo.Final))
        : periodo.Final.DiasUteisAte(periodo.GetUltimoDiaPossivelPeriodo(periodo.Final))) * previsaoEvolucaoDoPeriodo;
      var previsao = totalnoPeriodo + mediaPartesProximoPeriodo;

      // A zero result becomes null so the caller falls back to the simple forecast.
      return previsao == 0 ? null : previsao;
    }

    private static bool EhPeriodoDiferenteDoPermitido(Database virtualDatabase, PeriodoCalendario periodo) =>
      periodo.Final != virtualDatabase.PeriodoPermitido.Final;

    /// <summary>
    /// More than 14 working days between the permitted end and today counts as stale.
    /// </summary>
    private static bool EhBaseDesatualizada(Database virtualDatabase) =>
      virtualDatabase.PeriodoPermitido.Final.DiasUteisAte(DateTime.Today.ToDateOnly()) > 14;

    /// <summary>
    /// There must be at least a tenth of MaximoDias in working days; with 30, fewer than 3 fails.
    /// </summary>
    private static bool PossuiPoucosDiasUteis(PeriodoCalendario periodo) =>
      periodo.Inicial.DiasUteisAte(periodo.Final) < periodo.MaximoDias / 10;

    /// <summary>
    /// About two years of out-of-period history are required. No such sales counts as a short
    /// history.
    /// </summary>
    private static bool PossuiHistoricoCurto(Database virtualDatabase) =>
      !virtualDatabase.VendasForaPeriodo.Any() ||
      virtualDatabase.VendasForaPeriodo.Min(x => x.Emissao).DiasAte(virtualDatabase.VendasForaPeriodo.Max(x => x.Emissao)) <= 700;

    /// <summary>
    /// There must be sales on at least two distinct dates inside the period.
    /// </summary>
    private static bool PossuiPoucosDiasComVendas(Database virtualDatabase, PeriodoCalendario periodo) =>
      virtualDatabase.Vendas
        .Where(x => x.Emissao >= periodo.Inicial && x.Emissao <= periodo.Final)
        .Select(x => x.Emissao)
        .Distinct()
        .Count() < 2;

    /// <summary>
    /// Time, award and goal elements are excluded. The rest must be order or order-item selections,
    /// or elements without data filtering.
    /// </summary>
    private static bool ElementoAplicavelParaPrevisao(IElemento elemento) =>
      elemento.CategoriaElemento switch
      {
        Model.Elemento.eCategoriaElemento.Tempo => false,
        Model.Elemento.eCategoriaElemento.Premiacao => false,
        Model.Elemento.eCategoriaElemento.Metas => false,
        _ => true
      } &&
      (elemento.TipoElemento == Views.Controls.PopupSelecao.eTipoSelecao.Pedido ||
      elemento.TipoElemento == Views.Controls.PopupSelecao.eTipoSelecao.ItemDePedido ||
      !elemento.PermiteFiltroDados);

    private static bool PeriodoDentroIntervaloPrevisao(Database virtualDatabase, PeriodoCalendario periodo) =>
      virtualDatabase.PeriodoPermitido.Final == periodo.Final;

    private static bool EhTotalNoPeriodoMuitoPequeno(decimal total) =>
      total < 20;

    /// <summary>
    /// Builds one bucket per day and drops weekend buckets when only working days count. It then
    /// divides the sum by the day count; for example, 500 over 10 working days gives 50. An empty
    /// range or no buckets yields 0.
    /// </summary>
    private static decimal? MediaVendasPorDia(Periodo periodo, IElemento elementoValor, bool apenasDiasUteis)
    {
      var qtdDias = apenasDiasUteis ? periodo.Inicial.RangeDiasUteis(periodo.Final).Count() : periodo.Inicial.RangeDias(periodo.Final).Count();

      if (qtdDias == 0)
        return 0;

      var totalPorPeriodo = elementoValor.GetTotalPorPeriodo(data => new Periodo(data, data), periodo.Inicial, periodo.Final)
        .Where(x => !apenasDiasUteis || x.Key.Inicial.EhDiaDeSemana());

      return Convert.ToDecimal(totalPorPeriodo?.Any() != true ? 0 : totalPorPeriodo.Sum(x => (decimal)x.Value) / qtdDias);
    }
  }
}
