using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao
{
    public class TipoComparacaoAnoAnterior : ITipoComparacaoSemana
    {
        public eTipoComparacaoSemana TipoComparacao => eTipoComparacaoSemana.AnoAnterior;

        public string Nome => "Ano anterior";

        public string Descricao => "Mesmos dias há um ano atrás";

        public Periodo? GetSemanaAnterior(Periodo semana, Periodo periodoPermitido)
        {
            if (semana == null)
            {
                return null;
            }

            // The year-earlier window starts on the same calendar date, so it usually falls on a
            // different weekday. Only its start is checked against the allowed period.
            var dataComparacaoInicial = semana.Inicial.AddYears(-1);

            // Returns null when the shifted start lies outside the allowed period.
            if (periodoPermitido.Inicial <= dataComparacaoInicial && periodoPermitido.Final >= dataComparacaoInicial)
            {
                // Always a fixed seven days from the start, whatever length the input week has.
                return new Periodo(dataComparacaoInicial, dataComparacaoInicial.AddDays(6));
            }

            return null;
        }
    }
}
