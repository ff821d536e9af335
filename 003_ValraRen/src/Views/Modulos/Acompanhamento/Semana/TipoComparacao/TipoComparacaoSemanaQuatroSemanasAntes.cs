/*
 * Comparison strategy that maps a week to the same span 28 days earlier, or returns null when no
 * week is given.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao
{
    public class TipoComparacaoSemanaQuatroSemanasAntes : ITipoComparacaoSemana
    {
        public eTipoComparacaoSemana TipoComparacao => eTipoComparacaoSemana.QuatroSemanasAntes;

        public string Nome => "4 semanas antes";

        public string Descricao => "Mesmos dias no mês passado";

        public Periodo? GetSemanaAnterior(Periodo semana, Periodo periodoPermitido)
        {
            if (semana == null)
            {
                return null;
            }

            // Twenty-eight days is exactly four weeks, so each end keeps its weekday and the span
            // keeps its length. The result is not clamped to periodoPermitido.
            var inicioComparacao = semana.Inicial.AddDays(-28);
            var finalComparacao = semana.Final.AddDays(-28);

            return new Periodo(inicioComparacao, finalComparacao);
        }
    }
}
