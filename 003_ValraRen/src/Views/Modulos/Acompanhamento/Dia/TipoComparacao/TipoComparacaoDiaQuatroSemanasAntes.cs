/*
 * Goes back exactly 28 days, or returns null when that falls before the allowed period's start.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;

public class TipoComparacaoDiaQuatroSemanasAntes: ITipoComparacaoDia
{
    public eTipoComparacaoDia TipoComparacao => eTipoComparacaoDia.QuatroSemanasAntes;
    public string Nome => "Quatro semanas antes";
    public string Descricao => "Mesmo dia do mês anterior";

    public DateOnly? GetDiaAnterior(DateOnly data, Periodo periodoPermitido)
    {
        // Twenty-eight days is four whole weeks, so the weekday stays the same.
        var diaAnterior = data.AddDays(-28);
        return periodoPermitido.Inicial <= diaAnterior ? diaAnterior : null;
    }
}
