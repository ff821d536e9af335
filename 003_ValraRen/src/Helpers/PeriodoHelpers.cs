using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Helpers;

/// <summary>
/// Maps each eTipoSelecao granularity to calendar periods. All three methods must handle the same
/// cases, and any other value throws. Results are materialized with ToArray, so callers get a fixed
/// list. In GetPeriodosPermitidos, weeks run from the allowed start to dataFinalSelecionada rather
/// than to the allowed end.
/// </summary>
public static class PeriodoHelpers
{
    /// <summary>
    /// Retorna os itens da seleção de período permitidos para a seleção de período
    /// </summary>
    /// <param name="tipoSelecaoPeriodo">Tipo de seleção de período</param>
    /// <returns>Itens da seleção de período permitidos</returns>
    /// <exception cref="Exception">Tipo de seleção de período não reconhecido</exception>

    public static IList<PeriodoCalendario> GetPeriodosPermitidos(eTipoSelecao tipoSelecaoPeriodo, DateOnly dataFinalSelecionada, Periodo periodoPermitido) =>
        tipoSelecaoPeriodo switch
        {
            eTipoSelecao.Dia => periodoPermitido.Inicial.RangeDias(periodoPermitido.Final).Select(dia => new Dia(dia)).ToArray(),
            eTipoSelecao.Semana => Semana.GetSemanas(periodoPermitido.Inicial, dataFinalSelecionada).ToArray(),
            eTipoSelecao.Mes => Mes.GetMeses(periodoPermitido).ToArray(),
            eTipoSelecao.Bimestre => Bimestre.GetBimestres(periodoPermitido).ToArray(),
            eTipoSelecao.Trimestre => Trimestre.GetTrimestres(periodoPermitido).ToArray(),
            eTipoSelecao.Semestre => Semestre.GetSemestres(periodoPermitido.Inicial, periodoPermitido.Final).ToArray(),
            eTipoSelecao.Ano => Ano.GetAnos(periodoPermitido).ToArray(),
            _ => throw new Exception("Período não permitido"),
        };

    /// <summary>
    /// Retorna os itens da seleção de período selecionados na seleção de período
    /// </summary>
    /// <param name="tipoSelecaoPeriodo">Tipo de seleção de período</param>
    /// <returns>Itens da seleção de período selecionados</returns>
    /// <exception cref="Exception">Tipo de seleção de período não reconhecido</exception>

    public static IList<PeriodoCalendario> GetPeriodosSelecionados(eTipoSelecao tipoSelecaoPeriodo, Database database)
    {
        // Every branch below reads the selected dates from database, so it is checked once up
        // front.
        ArgumentNullException.ThrowIfNull(database, nameof(database));

        // Day, week and semester are built from the raw start and end dates. Month, bimester,
        // quarter and year take the Periodo returned by GetPeriodoSelecionado.
        return tipoSelecaoPeriodo switch
        {
            eTipoSelecao.Dia => database.DataInicialSelecionada.RangeDias(database.DataFinalSelecionada).Select(dia => new Dia(dia)).ToArray(),
            eTipoSelecao.Semana => Semana.GetSemanas(database.DataInicialSelecionada, database.DataFinalSelecionada).ToArray(),
            eTipoSelecao.Mes => Mes.GetMeses(database.GetPeriodoSelecionado()).ToArray(),
            eTipoSelecao.Bimestre => Bimestre.GetBimestres(database.GetPeriodoSelecionado()).ToArray(),
            eTipoSelecao.Trimestre => Trimestre.GetTrimestres(database.GetPeriodoSelecionado()).ToArray(),
            eTipoSelecao.Semestre => Semestre.GetSemestres(database.DataInicialSelecionada, database.DataFinalSelecionada).ToArray(),
            eTipoSelecao.Ano => Ano.GetAnos(database.GetPeriodoSelecionado()).ToArray(),
            _ => throw new Exception("Período não permitido"),
        };
    }

    /// <summary>
    /// Retorna o periodo calendario referente ao tipo de seleção de data dado
    /// </summary>

    public static Periodo GetPeriodo(this DateOnly data, eTipoSelecao tipoSelecao, Database database) =>
        tipoSelecao switch
        {
            eTipoSelecao.Dia => new Periodo(data, data),
            eTipoSelecao.Semana => Semana.GetSemana(data, database.GetPeriodoSelecionado()),
            eTipoSelecao.Mes => Mes.GetMes(data),
            eTipoSelecao.Bimestre => Bimestre.GetBimestre(data),
            eTipoSelecao.Trimestre => Trimestre.GetTrimestre(data),
            eTipoSelecao.Semestre => Semestre.GetSemestre(data),
            eTipoSelecao.Ano => new Ano(data.Year),
            _ => throw new Exception("Período não permitido"),
        };
}
