/*
 * Lists the five day-comparison strategies for display and builds one strategy from its enum
 * value. Both methods create new instances on every call. The list sets the order in which the
 * options appear.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;

public static class TipoComparacaoDiaFactory
{
    public static IEnumerable<TipoComparacaoDiaItem> GetTiposComparacao()
    {
        var tiposComparacao = new List<ITipoComparacaoDia>
        {
            new TipoComparacaoDiaAnterior(),
            new TipoComparacaoDiaSemanaAnterior(),
            new TipoComparacaoDiaQuatroSemanasAntes(),
            new TipoComparacaoDiaMesAnterior(),
            new TipoComparacaoDiaAnoAnterior()
        };

        // Select is deferred, so items are built each time the result is enumerated. DataFormatada
        // starts empty here.
        return tiposComparacao.Select(x => new TipoComparacaoDiaItem
        {
            TipoComparacao = x.TipoComparacao,
            Nome = x.Nome,
            DataFormatada = "",
            Descricao = x.Descricao
        });
    }

    public static ITipoComparacaoDia GetTipoComparacao(eTipoComparacaoDia tipoComparacao)
    {
        return tipoComparacao switch
        {
            eTipoComparacaoDia.DiaAnterior => new TipoComparacaoDiaAnterior(),
            eTipoComparacaoDia.SemanaAnterior => new TipoComparacaoDiaSemanaAnterior(),
            eTipoComparacaoDia.QuatroSemanasAntes => new TipoComparacaoDiaQuatroSemanasAntes(),
            eTipoComparacaoDia.MesAnterior => new TipoComparacaoDiaMesAnterior(),
            eTipoComparacaoDia.AnoAnterior => new TipoComparacaoDiaAnoAnterior(),
            _ => throw new ArgumentOutOfRangeException(nameof(tipoComparacao), tipoComparacao, null)
        };
    }
}
