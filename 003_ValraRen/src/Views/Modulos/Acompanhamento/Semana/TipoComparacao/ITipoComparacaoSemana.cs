/*
 * Week-comparison strategy with a kind, a name and a description. Its lookup maps a week period to
 * an earlier period, given the allowed period.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao
{
    public interface ITipoComparacaoSemana
    {
        eTipoComparacaoSemana TipoComparacao { get; }
        string Nome { get; }
        string Descricao { get; }

        Periodo GetSemanaAnterior(Periodo semana, Periodo periodoPermitido);
    }
}
