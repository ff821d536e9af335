/*
 * Refreshes the month summary's derived blocks from the month's sales and sale items: the
 * twelve-month column chart, three top-ten rankings and the indicator lists.
 * AtualizarEvolucaoUltimosMeses fetches the monthly totals once and feeds the labels, sales,
 * average and forecast series from them, so every series shares one month order. The forecast
 * series reads PrevisaoMes, so that property must be set before the chart is refreshed. The
 * ranking methods join sale items to their sales and to the database's clients or representatives,
 * and expose the results as ranking chart items with the largest first.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls.PopupSelecao;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ValraRen.Controls.Charts;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes
{
    public partial class ResumoMesVM : INotifyPropertyChanged
    {
        private void AtualizarEvolucaoUltimosMeses(Periodo mes, List<Venda> vendasMes, List<VendaProduto> vendasProdutosMes)
        {
            ValraRen.Model.Elemento.Valor valor = new ValraRen.Model.Elemento.Valor(_virtualDatabase);
            // The window starts on the first day of the month twelve months before Inicial and
            // ends on Final. For example, a month starting 15 Mar 2024 starts the window on 1 Mar
            // 2023, so the current month and the twelve before it are grouped by month and year.
            IEnumerable<(Periodo periodo, decimal valor)> evolucao = EvolucaoServices
                .GetEvolucao(
                    _virtualDatabase,
                    dataInicial: mes.Inicial.AddMonths(-12).PrimeiroDiaDoMes(),
                    dataFinal: mes.Final,
                    getPeriodo: (data => new Cyreren.Helpers.Datas.Mes(data.Month, data.Year)),
                    elemento: valor
                );

            // The evolution is read several times below; the labels, values and series lengths
            // must all come from the same months in the same order.
            UltimosMeses = evolucao
                .Select(x => x.periodo)
                .ToList();

            // Each label is the period's short text, taken in the same order as the values passed
            // next.
            AtualizarRotulosUltimosMeses(evolucao.Select(x => x.periodo.ToShortString()));
            AtualizarSeriesVendasUltimosMeses(evolucao.Select(x => x.valor));

            int quantidadeMeses = evolucao.Count();

            // Average throws InvalidOperationException on an empty sequence, so the series below
            // assume at least one month.
            decimal mediaMensal = evolucao.Average(x => x.valor);
            // The average covers every month in the window, the current one included.
            AtualizarSeriesMediaMensal(mediaMensal, quantidadeMeses);

            // PrevisaoMes is read as it stands now, so the caller must assign it before this
            // method runs.
            AtualizarSeriesPrevisao(PrevisaoMes, quantidadeMeses);
        }

        private void AtualizarSeriesVendasUltimosMeses(IEnumerable<decimal> valores)
        {
            // Clear before AddRange so a refresh replaces the points instead of appending to the
            // previous month's.
            _seriesVendasUltimosMeses.Clear();
            _seriesVendasUltimosMeses.AddRange(valores);
        }

        private void AtualizarSeriesMediaMensal(decimal mediaMensal, int quantidadeMeses)
        {
            _seriesMediaMensal.Clear();
            // Repeats the average once per month so the flat line spans the same points as the
            // sales series.
            _seriesMediaMensal.AddRange(Enumerable.Repeat(mediaMensal, quantidadeMeses));
        }

        private void AtualizarSeriesPrevisao(decimal? previsao, int quantidadeMeses)
        {
            // Cleared even when there is no forecast, so an earlier forecast does not linger.
            _seriesPrevisao.Clear();

            // For example, with 13 months and a forecast of 5000, twelve nulls are added and then
            // 5000, so only the last column gets a forecast.
            if (previsao != null)
            {
                // Leading nulls push the forecast onto the last slot, aligned with the current
                // month. The caller reaches this only after Average has succeeded, so
                // quantidadeMeses is at least 1 and the count is never negative.
                _seriesPrevisao.AddRange(Enumerable.Repeat<decimal?>(null, quantidadeMeses - 1));
                _seriesPrevisao.Add(previsao.Value);
            }
        }

        private void AtualizarMaioresClientes(List<Venda> vendasMes, List<VendaProduto> vendasProdutosMes)
        {
            // Inner joins drop sale items whose sale is not in vendasMes and sales whose client is
            // missing from ClientesForaPeriodo. The items are summed per client, and the ten
            // largest are kept. They are sorted ascending here, and the Reverse below turns them
            // back to descending. For example, totals 9, 5 and 3 become 3, 5, 9 here and end as 9,
            // 5, 3.
            var maiores = vendasProdutosMes
                .Join(
                    vendasMes,
                    vendaProduto => vendaProduto.VendaID,
                    venda => venda.ID,
                    (vendaProduto, venda) => new {vendaProduto, venda})
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new {a, cliente})
                .GroupBy(a => a.cliente, a => a.a.vendaProduto.Valor)
                .Select(g => new {Cliente = g.Key, Valor = g.Sum(x => x)})
                .OrderByDescending(x => x.Valor)
                .Take(10)
                .OrderBy(x => x.Valor)
                .ToList();

            // Texto is the client's name, and ValorFormatado uses the current culture's currency
            // format.
            MaioresClientes = maiores
                .Select(x =>
                    new ValraRen.Controls.Charts.RankingChart.RankingChartItem
                    {
                        Texto = x.Cliente.Nome,
                        Valor = Convert.ToDouble(x.Valor),
                        ValorFormatado = x.Valor.ToString("C"),
                    }
                )
                .Reverse()
                .ToList();
        }

        /// <summary>
        /// The parameters come in the reverse order of AtualizarMaioresClientes, so callers must
        /// pass the items first and the sales second. Apart from that, the join, sum and top-ten
        /// steps follow the client ranking.
        /// </summary>
        private void AtualizarMaioresRepresentantes(List<VendaProduto> vendasProdutosMes, List<Venda> vendasMes)
        {
            var maiores = vendasProdutosMes
                .Join(
                    vendasMes,
                    vendaProduto => vendaProduto.VendaID,
                    venda => venda.ID,
                    (vendaProduto, venda) => new {vendaProduto, venda})
                .Join(
                    _virtualDatabase.RepresentantesForaPeriodo,
                    a => a.venda.RepresentanteID,
                    representantes => representantes.ID,
                    (a, representantes) => new {a, representantes})
                .GroupBy(a => a.representantes, a => a.a.vendaProduto.Valor)
                .Select(g => new {Representante = g.Key, Valor = g.Sum(x => x)})
                .OrderByDescending(x => x.Valor)
                .Take(10)
                .OrderBy(x => x.Valor)
                .ToList();

            // Texto comes from the representative's ToString, not from a name field.
            MaioresRepresentantes = maiores
                .Select(x =>
                    new ValraRen.Controls.Charts.RankingChart.RankingChartItem
                    {
                        Texto = x.Representante.ToString(),
                        Valor = Convert.ToDouble(x.Valor),
                        ValorFormatado = x.Valor.ToString("C"),
                    }
                )
                .Reverse()
                .ToList();
        }

        private void AtualizarRepresentantesMaisAtendimentos(List<Venda> vendasMes)
        {
            // Counts distinct clients per representative, not sales. For example, three sales to
            // two clients count 2. Sales whose RepresentanteID matches no representative are
            // dropped by the join.
            var representantesMaisAtendimentos = vendasMes
                .Join(
                    _virtualDatabase.RepresentantesForaPeriodo,
                    venda => venda.RepresentanteID,
                    representantes => representantes.ID,
                    (venda, representantes) => new {venda, representantes})
                .GroupBy(a => a.representantes, a => a.venda.ClienteID)
                .Select(g => new {Representante = g.Key, Atendimentos = g.Select(x => x).Distinct().Count()})
                .OrderByDescending(x => x.Atendimentos)
                .Take(10)
                .OrderBy(x => x.Atendimentos)
                .ToList();

            // The label is singular only for exactly one client.
            RepresentantesMaisAtendimentos = representantesMaisAtendimentos
                .Select(
                    x =>
                        new ValraRen.Controls.Charts.RankingChart.RankingChartItem
                        {
                            Texto = x.Representante.ToString(),
                            Valor = Convert.ToDouble(x.Atendimentos),
                            ValorFormatado = x.Atendimentos == 1 ? "1 cliente" : $"{x.Atendimentos} clientes",
                        })
                .Reverse()
                .ToList();
        }

        private void AtualizarIndicadoresDoMes(List<Venda> vendasMes, List<VendaProduto> vendasProdutosMes, List<Venda> vendasMesAnterior, List<VendaProduto> vendasProdutosMesAnterior)
        {
            // The indicators come from both this month's lists and the previous month's lists.
            IndicadoresDoMes = GetIndicadores(vendasMes, vendasProdutosMes, vendasMesAnterior, vendasProdutosMesAnterior);

            // These six types make up the main panel. The result keeps the order of
            // IndicadoresDoMes, not the order of this array.
            eTipoSelecao[] principais =
            {
                eTipoSelecao.Rentabilidade,
                eTipoSelecao.Cliente,
                eTipoSelecao.Pedido,
                eTipoSelecao.Quantidade,
                eTipoSelecao.TicketMedio,
                eTipoSelecao.Margem,
            };
            // The filter is not materialized, so it runs again each time the result is enumerated.
            PrincipaisIndicadoresDoMes = IndicadoresDoMes
                .Where(indicador => principais.Contains(indicador.TipoSelecao));
        }
    }
}
