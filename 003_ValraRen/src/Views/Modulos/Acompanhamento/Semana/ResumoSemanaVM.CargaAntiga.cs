/*
 * Builds a week summary: it filters stored sales to the chosen week, totals product sales against
 * a second list to get growth, then refreshes product, hourly, representative and client charts.
 * The totals come from the _vendasProdutos and _vendasProdutoDiaAnterior fields, not from the
 * filtered week list.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    public partial class ResumoSemanaVM : System.ComponentModel.INotifyPropertyChanged
    {
        public async Task setSemanaDataAsync(Periodo semana)
        {
            // The previous period is the same range moved back seven days, so day 8 to 14 becomes
            // day 1 to 7.
            var semanaAnterior = new Periodo(semana.Inicial.AddDays(-7), semana.Final.AddDays(-7));

            // Both bounds are inclusive, so a sale stamped exactly at Final counts in the week.
            var vendasSemana = _vendasDaSemana
                .Where(x => x.Emissao >= semana.Inicial && x.Emissao <= semana.Final)
                .ToList();

            var vendasSemanaAnterior = _vendasDaSemana
                .Where(x => x.Emissao >= semanaAnterior.Inicial && x.Emissao <= semanaAnterior.Final)
                .ToList();

            setValoresDaSemana(semana, _vendasProdutos, _vendasProdutoDiaAnterior);

            // Each chart update finishes before the next one starts.
            await setGraficoValorProdutosAsync(vendasSemana);
            await setEvolucaoVendasHoraAsync(semana);
            await setGraficoValorRepresentantesAsync(vendasSemana);
            await setGraficoValorClientesAsync(vendasSemana);
        }

        private void setValoresDaSemana(Periodo semana, List<VendaProduto> vendasProdutos, List<VendaProduto> vendasProdutoDiaAnterior)
        {

            // When values are hidden, ValorSemanaAnterior keeps its last value.
            if(!ValorVisivel)
            {
                ValorTotal = 0;
                EvolucaoSemana = 0;
                EvolucaoSemanaFormatada = "";
                return;
            }

            ValorTotal = vendasProdutos.Sum(vp => vp.Valor);

            ValorSemanaAnterior = vendasProdutoDiaAnterior.Sum(vp => vp.Valor);

            EvolucaoSemana = CalculadoraKPI.Evolucao(ValorTotal, ValorSemanaAnterior);

            // Only a positive difference gets a plus sign; a negative one takes its sign from the
            // currency format.
            var valorEvolucao = $"{(ValorTotal - ValorSemanaAnterior > 0 ? "+" : "")}{ValorTotal - ValorSemanaAnterior:C}";

            // A zero difference shows "-". Otherwise 1200 against 1000 shows the Evolucao
            // percentage with no decimals, followed by the +200 currency difference in brackets.
            EvolucaoSemanaFormatada = ValorTotal - ValorSemanaAnterior != 0 ? $"{EvolucaoSemana:P0} ({valorEvolucao})" : "-";
        }
    }
}
