/*
 * Picks the same day in the previous month. If that month is shorter, it uses the month's last
 * day. It returns null when the result falls before the allowed period's start.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;

public class TipoComparacaoDiaMesAnterior: ITipoComparacaoDia
{
    public eTipoComparacaoDia TipoComparacao => eTipoComparacaoDia.MesAnterior;
    public string Nome => "Mês anterior";
    public string Descricao => "Mesmo dia do mesmo mês anterior";

    public DateOnly? GetDiaAnterior(DateOnly data, Periodo periodoPermitido)
    {
        var dia = data.Day;
        // The day before the current month's first day is the previous month's last day. January
        // therefore rolls into December of the previous year. For example, 2023-03-31 gives
        // 2023-02-28.
        var ultimoDiaMes = new DateOnly(data.Year, data.Month, 1).AddDays(-1);
        var diaAnterior = dia <= ultimoDiaMes.Day ? new DateOnly(ultimoDiaMes.Year, ultimoDiaMes.Month, dia) : ultimoDiaMes;
        return periodoPermitido.Inicial <= diaAnterior ? diaAnterior : null;
    }
}
