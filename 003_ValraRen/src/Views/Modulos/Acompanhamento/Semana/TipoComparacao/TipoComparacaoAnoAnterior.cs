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
            // different weekday. Its start is checked against the allowed period and its end is capped by it.
            var dataComparacaoInicial = semana.Inicial.AddYears(-1);
            var dataComparacaoFinal = semana.Final.AddYears(-1);

            // Returns null when the shifted start lies outside the allowed period.
            if (periodoPermitido.Inicial <= dataComparacaoInicial && periodoPermitido.Final >= dataComparacaoInicial)
            {
                // Same length as the input week, ending no later than the allowed period.
                if (dataComparacaoFinal > periodoPermitido.Final)
                {
                    dataComparacaoFinal = periodoPermitido.Final;
                }

                return new Periodo(dataComparacaoInicial, dataComparacaoFinal);
            }

            return null;
        }
    }
}
