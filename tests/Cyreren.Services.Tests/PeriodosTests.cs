/*
 * Checks the period types of Cyreren.Helpers.Datas on fixed DateOnly values. It covers how a date
 * picks its month, bimester, quarter, semester or Monday-to-Sunday week, and how the previous
 * period and the same period a year back are found across year ends. It also shows how a range is
 * cut into periods whose first and last pieces are trimmed to the range, and that Periodo raises
 * PeriodoAlterado only when its dates change.
 */
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Xunit;

namespace Cyreren.Services.Tests;

/// <summary>
/// Calendar periods of Cyreren.Helpers: the previous period, the same period a year before, the days
/// each covers, and how a range is cut into periods.
/// </summary>
public class PeriodosTests
{
    /// <summary>
    /// Short builder so the expected dates read as year, month, day.
    /// </summary>
    static DateOnly D(int a, int m, int d) => new(a, m, d);

    [Fact]
    public void Mes_AnteriorAnoAnteriorEDias()
    {
        var marco = Mes.GetMes(D(2024, 3, 15));
        Assert.Equal((D(2024, 3, 1), D(2024, 3, 31)), (marco.Inicial, marco.Final));
        Assert.Equal(new Mes(2, 2024), marco.GetMesAnterior());
        // January's previous month crosses the year: 1/2024 gives 12/2023.
        Assert.Equal(new Mes(12, 2023), new Mes(1, 2024).GetMesAnterior());
        var anoAnterior = (Mes)new Mes(2, 2024).GetPeriodoAnoAnterior();
        // February 2024 has 29 days, but the same month a year earlier ends on the 28th because
        // 2023 is not a leap year.
        Assert.Equal(D(2023, 2, 28), anoAnterior.Final);
        // DiasAte counts both ends: 1 to 29 February is 29 days.
        Assert.Equal(29, new Mes(2, 2024).Inicial.DiasAte(new Mes(2, 2024).Final));
        Assert.Equal("Mar-24", marco.ToShortString());
    }

    [Theory]
    [InlineData(1, eBimestre.Primeiro, 1, 2)]
    [InlineData(8, eBimestre.Quarto, 7, 8)]
    [InlineData(12, eBimestre.Sexto, 11, 12)]
    public void Bimestre_DaData(int mes, eBimestre numero, int mesInicial, int mesFinal)
    {
        // Bimesters are fixed pairs of months; August (8) falls in the fourth, July and August,
        // and the period ends on the last day of the second month.
        var bimestre = Bimestre.GetBimestre(D(2024, mes, 10))!;
        Assert.Equal(numero, bimestre.NumeroBimestre);
        Assert.Equal(D(2024, mesInicial, 1), bimestre.Inicial);
        Assert.Equal(D(2024, mesFinal, 1).UltimoDiaDoMes(), bimestre.Final);
    }

    [Fact]
    public void Bimestre_TrimestreESemestre_AnteriorViraOAno()
    {
        // The first bimester's previous one is the sixth of the year before, November and
        // December.
        var bimestre = Bimestre.GetBimestre(2024, eBimestre.Primeiro)!.GetBimestreAnterior();
        Assert.Equal((eBimestre.Sexto, 2023, D(2023, 11, 1), D(2023, 12, 31)), (bimestre.NumeroBimestre, bimestre.Ano, bimestre.Inicial, bimestre.Final));

        var trimestre = Trimestre.GetTrimestre(2024, eTrimestre.Primeiro).GetTrimestreAnterior();
        Assert.Equal((eTrimestre.Quarto, 2023, D(2023, 10, 1), D(2023, 12, 31)), (trimestre.NumeroTrimestre, trimestre.Ano, trimestre.Inicial, trimestre.Final));

        var semestre = Semestre.GetSemestre(D(2024, 3, 1)).GetSemestreAnterior();
        Assert.Equal((eSemestre.Segundo, 2023, D(2023, 7, 1)), (semestre.NumeroSemestre, semestre.Ano, semestre.Inicial));
        Assert.Equal("2º semestre de 2023", semestre.ToString());
        Assert.Equal("4º tri. 23", trimestre.ToShortString());
    }

    [Fact]
    public void Intervalo_CortadoEmPeriodos_BordasAparadas()
    {
        var periodo = new Periodo(D(2023, 11, 15), D(2024, 2, 10));

        // 15 Nov 2023 to 10 Feb 2024 spans two calendar years; the first piece starts at the
        // range's start and the last ends at its end, not on the years' bounds.
        var anos = Ano.GetAnos(periodo).ToList();
        Assert.Equal(new[] { 2023, 2024 }, anos.Select(a => a.NumeroAno));
        Assert.Equal((D(2023, 11, 15), D(2024, 2, 10)), (anos[0].Inicial, anos[1].Final));

        var trimestres = Trimestre.GetTrimestres(periodo);
        // Q4 2023 and Q1 2024, trimmed at both outer edges.
        Assert.Equal(2, trimestres.Length);
        Assert.Equal((D(2023, 11, 15), D(2024, 2, 10)), (trimestres[0].Inicial, trimestres[1].Final));

        var bimestres = Bimestre.GetBimestres(periodo);
        Assert.Equal(new[] { eBimestre.Sexto, eBimestre.Primeiro }, bimestres.Select(b => b!.NumeroBimestre));

        var meses = Mes.GetMeses(periodo).ToList();
        // November, December, January and February; November is cut short at the start and is
        // flagged incomplete, while December is a whole month.
        Assert.Equal(4, meses.Count);
        Assert.Equal((D(2023, 11, 15), D(2024, 2, 10)), (meses[0].Inicial, meses[3].Final));
        Assert.False(meses[0].EhPeriodoCompleto());
        Assert.True(meses[1].EhPeriodoCompleto());

        var semestres = Semestre.GetSemestres(periodo.Inicial, periodo.Final).ToList();
        Assert.Equal(new[] { eSemestre.Segundo, eSemestre.Primeiro }, semestres.Select(s => s.NumeroSemestre));

        // An Ano cannot be built from a range that covers two years.
        Assert.Throws<Exception>(() => new Ano(periodo));
    }

    [Fact]
    public void Semana_SegundaADomingo()
    {
        // 2024-05-15 is a Wednesday; Sunday 2024-05-19 still belongs to the week of Monday the 13th.
        var semana = Semana.GetSemana(D(2024, 5, 15));
        Assert.Equal((D(2024, 5, 13), D(2024, 5, 19)), (semana.Inicial, semana.Final));
        Assert.Equal(semana, Semana.GetSemana(D(2024, 5, 19)));
        // From a Wednesday, GetUltimoDiaPossivelPeriodo gives that week's Sunday.
        Assert.Equal(D(2024, 5, 19), semana.GetUltimoDiaPossivelPeriodo(D(2024, 5, 15)));

        var anterior = semana.GetPeriodoAnoAnterior();
        // A year back keeps the day and month, so the week starts on Saturday 13 May 2023 instead
        // of a Monday.
        Assert.Equal((D(2023, 5, 13), D(2023, 5, 19)), (anterior.Inicial, anterior.Final));

        // A range cut into weeks: the first starts at the range, the last ends at it.
        var semanas = Semana.GetSemanas(D(2024, 5, 15), D(2024, 5, 28)).ToList();
        // The first week is trimmed to start on Wednesday 15; the next two start on Mondays 20 and
        // 27, and the last is cut at Tuesday 28.
        Assert.Equal(new[] { D(2024, 5, 15), D(2024, 5, 20), D(2024, 5, 27) }, semanas.Select(s => s.Inicial));
        Assert.Equal(D(2024, 5, 28), semanas[^1].Final);

        // Monday to Friday only: 15 (Wed) to 28 (Tue) has 10 working days.
        Assert.Equal(10, D(2024, 5, 15).DiasUteisAte(D(2024, 5, 28)));
    }

    [Fact]
    public void Periodo_AvisaAlteracaoUmaVez()
    {
        var periodo = new Periodo(D(2024, 1, 1), D(2024, 1, 31));
        int avisos = 0;
        periodo.PeriodoAlterado += (_, _) => avisos++;

        periodo.SetPeriodo(D(2024, 2, 1), D(2024, 2, 29));
        // Setting the same dates again raises no event, so the count stays at 1.
        periodo.SetPeriodo(D(2024, 2, 1), D(2024, 2, 29));

        Assert.Equal(1, avisos);
        // PossuiData includes the final day and excludes the day after it.
        Assert.True(periodo.PossuiData(D(2024, 2, 29)));
        Assert.False(periodo.PossuiData(D(2024, 3, 1)));
    }
}
