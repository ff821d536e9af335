/*
 * Finds the previous weekday before the given date, skipping Saturday and Sunday. It returns null
 * when that day falls before the allowed period's start.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;

public class TipoComparacaoDiaAnterior: ITipoComparacaoDia
{
    public eTipoComparacaoDia TipoComparacao => eTipoComparacaoDia.DiaAnterior;
    public string Nome => "Dia anterior";
    public string Descricao => "Dia anterior, porém ignorando finais de semana";

    public DateOnly? GetDiaAnterior(DateOnly data, Periodo periodoPermitido)
    {
        var diaAnterior = data.AddDays(-1);
        // A Sunday goes back two more days and a Saturday one more, so both land on Friday. For
        // example, Monday 2024-03-04 steps to Sunday 03-03, then to Friday 03-01.
        diaAnterior = diaAnterior.DayOfWeek == DayOfWeek.Sunday ? diaAnterior.AddDays(-2) : diaAnterior.DayOfWeek == DayOfWeek.Saturday ? diaAnterior.AddDays(-1) : diaAnterior;
        return periodoPermitido.Inicial <= diaAnterior ? diaAnterior : null;
    }
}
