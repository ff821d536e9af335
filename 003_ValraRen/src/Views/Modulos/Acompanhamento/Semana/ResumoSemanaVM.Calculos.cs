/*
 * Computes the figures behind a weekly sales summary from the sales data held in
 * `_virtualDatabase` and from the lists passed in. Representatives who sold in the 29 days before
 * the week but not during it are scored and ranked by days without a sale and by distinct clients
 * served per 30 days. Indicators are filtered down to a fixed set of main ones. Three daily
 * sales-value series are rebuilt in place: the week itself, the week before, and a weekday average
 * over the prior 365 days. Several steps read the `Semana` property, while others use the `semana`
 * argument they receive.
 */
using Autofac;
using ValraRen.Helpers.Extensions;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using Serilog;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    public partial class ResumoSemanaVM : INotifyPropertyChanged
    {
        private void CalcularRepresentantesSemAtendimento(Periodo semana, List<Venda> vendasDaSemana)
        {
            // Representatives who made any sale this week; these are removed from the wider list
            // below.
            int[] representantesDaSemana = vendasDaSemana.Select(x => x.RepresentanteID).Distinct().ToArray();
            List<Representante> representantesNoPeriodoAmpliado = CalcularRepresentantesNoPeriodoAmpliado();

            // Only representatives whose clients-per-month figure could be computed are kept. The
            // ranking score is days without a sale plus three times clients per month, so 12 days
            // and 4 clients per month gives 24, and the highest score comes first.
            this.RepresentantesSemAtendimento = representantesNoPeriodoAmpliado
                .Where(x => !representantesDaSemana.Any( repID => repID == x.ID))
                .Select(x => CalcularRepresentanteSemAtendimento(semana, x))
                .Where(x => x.ClientesAtendidosPorMes.HasValue)
                .OrderByDescending(x => x.DiasSemAtendimento + x.ClientesAtendidosPorMes * 3);


            // Counting runs the whole query above, which is how the singular or plural caption
            // gets its number.
            int quantidadeReps = RepresentantesSemAtendimento.Count();
            DescricaoRepresentantesSemAtendimento = new DescricaoRepresentantesSemAtendimentoRecord(
                quantidadeReps == 1 ? "1 representante" : $"{quantidadeReps} representantes",
                quantidadeReps == 1 ? "não vendeu nessa semana" : "não venderam nessa semana"
                );
        }

        /// <summary>
        /// Builds one row by combining the two separate lookups with their display texts; a null
        /// client rate is kept here and removed later by the caller.
        /// </summary>
        private RepresentanteSemAtendimento CalcularRepresentanteSemAtendimento(Periodo semana, Representante representante)
        {
            int? clientesAtendidosPorMes = CalcularClientesAtendidosPorMes(representante.ID);
            int diasSemAtendimento = CalcularDiasSemAtendimento(semana, representante.ID);

            return new RepresentanteSemAtendimento
            {
                Representante = representante,
                ClientesAtendidosPorMes = clientesAtendidosPorMes,
                ClientesAtendidosPorMesDescricao = DescreverClientesAtendidosPorMes(clientesAtendidosPorMes),
                DiasSemAtendimento = diasSemAtendimento,
                DiasSemAtendimentoDescricao = diasSemAtendimento == 1 ? "1 dia" : $"{diasSemAtendimento} dias",
            };
        }

        private int CalcularDiasSemAtendimento(Periodo semana, int representanteID)
        {
            // Finds this representative's latest sale before the week starts. Sales inside the
            // week are excluded, so the gap runs from that sale to the week's last day.
            DateOnly ultimaVenda = _virtualDatabase.VendasForaPeriodo
                .Where(x => x.RepresentanteID == representanteID && x.Emissao < semana.Inicial)
                .Max(x => x.Emissao);

            return ultimaVenda.DiasAte(semana.Final);
        }

        /// <summary>
        /// Returns distinct clients served per 30 days of history, or null when there is no current
        /// week or not enough history.
        /// </summary>
        private int? CalcularClientesAtendidosPorMes(int representanteID)
        {
            if (Semana is null) return null;

            DateOnly dataInicialAAnalisar = CalcularDataInicial();

            // Requires the start date to be more than 30 days before the week's last day, so very
            // short histories do not produce inflated rates.
            if (!AtendeuMinimoDeDiasParaAnalisar(dataInicialAAnalisar)) return null;

            // Caps the window at about 300 days. A first sale 500 days back becomes the week start
            // minus 299, while one 100 days back is kept.
            dataInicialAAnalisar = dataInicialAAnalisar.AddDays(300) > Semana.Inicial ? dataInicialAAnalisar : Semana.Inicial.AddDays(-299);

            // Counts each client once, however many sales it had, from the window start through
            // the week's last day.
            int quantidadeClientes = _virtualDatabase.VendasForaPeriodo
                .Where(x => x.RepresentanteID == representanteID
                    && x.Emissao <= Semana.Final
                    && x.Emissao >= dataInicialAAnalisar
                    )
                .Select(x => x.ClienteID)
                .Distinct()
                .Count();

            decimal diasPeriodoAnalisado = dataInicialAAnalisar.DiasAte(Semana.Inicial);

            // Scales the client count to a 30-day month and truncates it to an int. For example,
            // 45 clients over 150 days gives 9.
            return (int)((quantidadeClientes * 30) / diasPeriodoAnalisado);

            // Takes the earliest sale date of this representative as the start of the history.
            DateOnly CalcularDataInicial()
            {
                DateOnly? primeiraVenda = _virtualDatabase.VendasForaPeriodo
                    .Where(x => x.RepresentanteID == representanteID)
                    .OrderBy(x => x.Emissao)
                    .Select(x => x.Emissao)
                    .FirstOrDefault();

                return primeiraVenda ?? Semana.Inicial.AddDays(-29);
            }

            bool AtendeuMinimoDeDiasParaAnalisar(DateOnly dataInicial)
            {
                if (Semana is null) return false;

                return dataInicial.AddDays(30) < Semana.Final;
            }
        }

        /// <summary>
        /// Opta por 30 dias para pegar exatamente 1 mês, não se preocupa muito com a semana.
        /// </summary>
        private List<Representante> CalcularRepresentantesNoPeriodoAmpliado()
        {
            // With no week selected there is nothing to compare against, so the list is empty.
            if (Semana is null) return [];

            DateOnly dataInicial = Semana.Inicial.AddDays(-29);

            // The window runs from 29 days before the week's first day up to, but not including,
            // that day. Joining sales to representatives yields one entry per sale, and Distinct
            // collapses the repeats.
            return _virtualDatabase.VendasForaPeriodo
                .Where(x => x.Emissao >= dataInicial && x.Emissao < Semana.Inicial)
                .Join(_virtualDatabase.RepresentantesForaPeriodo,
                    venda => venda.RepresentanteID,
                    representante => representante.ID,
                    (venda, representante) => representante)
                .Distinct()
                .ToList();
        }

        private void CalcularIndicadoresDaSemana(List<Venda> vendasSemana, List<VendaProduto> vendasProdutoSemana, List<Venda> vendasSemanaAnterior, List<VendaProduto> vendasProdutoSemanaAnterior)
        {
            // All indicators are kept, and the subset of main ones is derived from them.
            IndicadoresDaSemana = GetIndicadores(vendasSemana, vendasProdutoSemana, vendasSemanaAnterior, vendasProdutoSemanaAnterior);

            // Only these six selection types count as main indicators, and they keep the order in
            // which `IndicadoresDaSemana` lists them.
            eTipoSelecao[] principais = [
                eTipoSelecao.Rentabilidade,
                eTipoSelecao.Cliente,
                eTipoSelecao.Pedido,
                eTipoSelecao.Quantidade,
                eTipoSelecao.TicketMedio,
                eTipoSelecao.Margem,
            ];

            PrincipaisIndicadoresDaSemana = IndicadoresDaSemana.Where(indicador => principais.Contains(indicador.TipoSelecao));
        }

        private void CalcularSeriesVendasSemana(Periodo semana, List<Venda> vendasSemana, List<VendaProduto> vendasProdutosSemana)
        {
            // Each call clears and refills its own series, so the three calls can run in any
            // order.
            CalcularVendasPorDiaNaSemanaDestaca(semana, vendasSemana, vendasProdutosSemana);
            CalcularVendasPorDiaNaSemanaAnterior(semana, vendasSemana, vendasProdutosSemana);
            CalcularMediaPorDiaDaSemanaDoAno(semana, vendasSemana, vendasProdutosSemana);
        }


        private void CalcularVendasPorDiaNaSemanaDestaca(Periodo semana, List<Venda> vendasSemana, List<VendaProduto> vendasProdutosSemana)
        {
            // Joins sales to their items and sums item values per emission date, giving one total
            // per day that had sales.
            List<(DateOnly Data, decimal Valor)> vendasPorDiaSemanaTemp = [.. vendasSemana
                .Join(vendasProdutosSemana,
                      venda => venda.ID,
                      vendaProduto => vendaProduto.VendaID,
                      (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(c => c.venda.Emissao)
                .Select(g =>
                (
                    g.Key,
                    Valor: g.Sum(x => x.vendaProduto.Valor))
                )];

            // Expands the totals over all seven days from the week's first day, so days without
            // sales become 0 and the series always has 7 values in date order.
            var vendasPorDiaSemana = semana.Inicial.RangeDias(semana.Inicial.AddDays(6))
                    .Select(dia => new
                    {
                        Data = dia,
                        Valor = vendasPorDiaSemanaTemp.Where(x => x.Data.Equals(dia)).Sum(x => x.Valor)
                    });

            _seriesVendasSemana.Clear();
            _seriesVendasSemana.AddRange(vendasPorDiaSemana.Select(x => x.Valor));
        }

        private void CalcularVendasPorDiaNaSemanaAnterior(Periodo semana, List<Venda> vendasSemana, List<VendaProduto> vendasProdutosSemana)
        {
            // The previous week is the seven days ending the day before the current week starts.
            DateOnly inicioSemanaAnterior = semana.Inicial.AddDays(-7);
            DateOnly fimSemanaAnterior = semana.Inicial.AddDays(-1);

            // Reads from the full sales data rather than the lists passed in, since those only
            // cover the current week.
            List<(DateOnly Data, decimal Valor)> vendasPorDiaSemanaTemp = [.. _virtualDatabase.VendasForaPeriodo
                .Where(x => x.Emissao >= inicioSemanaAnterior && x.Emissao <= fimSemanaAnterior)
                .Join(_virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(c => c.venda.Emissao)
                .Select(g =>
                (
                    g.Key,
                    Valor: g.Sum(x => x.vendaProduto.Valor)
                ))];

            // Fills gaps with 0 so both weekly series line up day by day.
            var vendasPorDiaSemanaAnterior = inicioSemanaAnterior.RangeDias(fimSemanaAnterior)
                .Select(dia => new
                {
                    Data = dia,
                    Valor = vendasPorDiaSemanaTemp.Where(x => x.Data.Equals(dia)).Sum(x => x.Valor)
                });

            _seriesVendasSemanaAnterior.Clear();
            _seriesVendasSemanaAnterior.AddRange(vendasPorDiaSemanaAnterior.Select(x => x.Valor));
        }

        private void CalcularMediaPorDiaDaSemanaDoAno(Periodo semana, List<Venda> vendasSemana, List<VendaProduto> vendasProdutosSemana)
        {
            // The history covers the 365 days before the week, with the week itself excluded.
            DateOnly inicio = semana.Inicial.AddDays(-365);
            DateOnly fim = semana.Inicial.AddDays(-1);

            var vendasPorDiaBruto = _virtualDatabase.VendasForaPeriodo
                .Where(x => x.Emissao >= inicio && x.Emissao <= fim)
                .Join(
                    _virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto }
                )
                .GroupBy(c => c.venda.Emissao)
                .Select(g => (
                    Data: g.Key,
                    Valor: g.Sum(x => x.vendaProduto.Valor)
                )).ToList();

            _seriesVendasSemanaMediaAno.Clear();

            // With no sales in the year, the average series is left empty.
            if (!vendasPorDiaBruto.Any())
                return;

            // The order is fixed from Monday to Sunday, whatever weekday the selected week starts
            // on.
            DayOfWeek[] diasDaSemanaFixo = [
                DayOfWeek.Monday, 
                DayOfWeek.Tuesday, 
                DayOfWeek.Wednesday,
                DayOfWeek.Thursday, 
                DayOfWeek.Friday, 
                DayOfWeek.Saturday, 
                DayOfWeek.Sunday
            ];

            for (int i = 0; i < diasDaSemanaFixo.Length; i++)
            {
                var dayOfWeek = diasDaSemanaFixo[i];

                // Counts calendar occurrences of this weekday between the first and last dates
                // that had sales, so days without sales still count in the average. For example,
                // 104000 spread over 52 Mondays gives 2000.
                int contarDiasDaSemanaDaMediaAno = vendasPorDiaBruto.Min(venda => venda.Data).RangeDias(vendasPorDiaBruto.Max(x => x.Data))
                    .Count(dia => dia.DayOfWeek.Equals(dayOfWeek));

                // A weekday that never occurs in a span shorter than a week is skipped, so the
                // series can hold fewer than 7 values.
                if (contarDiasDaSemanaDaMediaAno == 0) continue;

                _seriesVendasSemanaMediaAno.Add(vendasPorDiaBruto
                    .Where(x => x.Data.DayOfWeek.Equals(dayOfWeek)).Sum(x => x.Valor) / contarDiasDaSemanaDaMediaAno);
            }
        }

    }
}
