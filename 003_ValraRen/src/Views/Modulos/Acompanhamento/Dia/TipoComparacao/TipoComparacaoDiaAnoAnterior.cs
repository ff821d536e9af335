/*
 * Picks the comparison date one year before the given date, in the same month and day. If that day
 * doesn't exist a year earlier, it uses the month's last day. It returns null when the result
 * falls before the allowed period's start.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;

public class TipoComparacaoDiaAnoAnterior: ITipoComparacaoDia
{
    public eTipoComparacaoDia TipoComparacao => eTipoComparacaoDia.AnoAnterior;
    public string Nome => "Ano anterior";
    public string Descricao => "Mesmo dia do mesmo mês do ano anterior";
    
    public DateOnly? GetDiaAnterior(DateOnly data, Periodo periodoPermitido)
    {
        var dia = data.Day;
        // Takes the first day of the same month one year earlier, adds a month and subtracts a day
        // to get that month's last day. For example, 2024-02-29 gives 2023-02-28, so the day is
        // clamped.
        var ultimoDiaMes = new DateOnly(data.Year - 1, data.Month, 1).AddMonths(1).AddDays(-1);
        var diaAnterior = dia <= ultimoDiaMes.Day ? new DateOnly(data.Year - 1, data.Month, dia) : ultimoDiaMes;
        return periodoPermitido.Inicial <= diaAnterior ? diaAnterior : null;
    }
}
