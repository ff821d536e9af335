/*
 * Month-comparison strategy with a kind, a name and a description. Its lookup maps a month period
 * to a non-nullable earlier period, given the allowed period.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes.TipoComparacao
{
    public interface ITipoComparacaoMes
    {
        eTipoComparacaoMes TipoComparacao { get; }
        string Nome { get; }
        string Descricao { get; }

        Periodo GetMesAnterior(Periodo mes, Periodo periodoPermitido);
    }
}
