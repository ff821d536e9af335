/*
 * Comparison strategy that maps a week to the same days seven days earlier, or returns null when
 * no week is given.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao
{
    public class TipoComparacaoSemanaSemanaAnterior : ITipoComparacaoSemana
    {
        public eTipoComparacaoSemana TipoComparacao => eTipoComparacaoSemana.SemanaAnterior;

        public string Nome => "Semana anterior";

        public string Descricao => "Mesmos dia da semana atual na semana passada";

        public Periodo? GetSemanaAnterior(Periodo semana, Periodo periodoPermitido)
        {
            if (semana == null)
            {
                return null;
            }

            // Shifting both ends by seven days keeps each weekday and the span's length. For
            // example, a Monday-to-Sunday week maps to the previous Monday-to-Sunday.
            return new Periodo(semana.Inicial.AddDays(-7), semana.Final.AddDays(-7));
        }
    }
}
