/*
 * Creates the week comparison strategies. GetTiposComparacao projects the three
 * ITipoComparacaoSemana implementations into TipoComparacaoSemanaItem entries for selection lists.
 * GetTipoComparacao maps a chosen eTipoComparacaoSemana back to a new strategy instance. A new
 * strategy has to be added to both methods so that the list and the lookup agree.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao
{
    public static class TipoComparacaoSemanaFactory
    {
        /// <summary>
        /// Items are produced lazily and in list order. Each enumeration builds new strategy
        /// objects and items, and DataFormatada is left empty.
        /// </summary>
        public static IEnumerable<TipoComparacaoSemanaItem> GetTiposComparacao()
        {
            return new List<ITipoComparacaoSemana>
            {
                new TipoComparacaoSemanaSemanaAnterior(),
                new TipoComparacaoSemanaQuatroSemanasAntes(),
                new TipoComparacaoAnoAnterior()
            }.Select(x => new TipoComparacaoSemanaItem
            {
                TipoComparacao = x.TipoComparacao,
                Nome = x.Nome,
                DataFormatada = "",
                Descricao = x.Descricao
            });
        }

        public static ITipoComparacaoSemana GetTipoComparacao(eTipoComparacaoSemana tipoComparacao)
        {
            // Returns a new instance on each call, and a value with no matching arm throws
            // ArgumentOutOfRangeException.
            return tipoComparacao switch
            {
                eTipoComparacaoSemana.SemanaAnterior => new TipoComparacaoSemanaSemanaAnterior(),
                eTipoComparacaoSemana.QuatroSemanasAntes => new TipoComparacaoSemanaQuatroSemanasAntes(),
                eTipoComparacaoSemana.AnoAnterior => new TipoComparacaoAnoAnterior(),
                _ => throw new ArgumentOutOfRangeException(nameof(tipoComparacao), tipoComparacao, null)
            };
        }
    }
}
