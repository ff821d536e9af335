/*
 * Day-comparison strategy with a kind, a name and a description. Its lookup may return null,
 * meaning there is no earlier day to compare.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao
{
    public interface ITipoComparacaoDia
    {
        eTipoComparacaoDia TipoComparacao { get; }
        string Nome { get; }
        string Descricao { get; }
        DateOnly? GetDiaAnterior(DateOnly data, Periodo periodoPermitido);
    }
}
