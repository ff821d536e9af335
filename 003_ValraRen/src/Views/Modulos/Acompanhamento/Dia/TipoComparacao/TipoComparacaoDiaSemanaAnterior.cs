/*
 * Goes back exactly seven days, or returns null when that falls before the allowed period's start.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;

public class TipoComparacaoDiaSemanaAnterior: ITipoComparacaoDia
{
    public eTipoComparacaoDia TipoComparacao => eTipoComparacaoDia.SemanaAnterior;
    public string Nome => "Semana anterior";
    public string Descricao => "Mesmo dia da semana anterior";

    public DateOnly? GetDiaAnterior(DateOnly data, Periodo periodoPermitido)
    {
        // Seven days back keeps the same weekday and may cross into the previous month or year.
        var diaAnterior = data.AddDays(-7);
        return periodoPermitido.Inicial <= diaAnterior ? diaAnterior : null;
    }
}
