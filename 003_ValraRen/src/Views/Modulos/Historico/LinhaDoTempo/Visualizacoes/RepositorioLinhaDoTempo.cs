/*
 * Builds a per-entity timeline of sales values over calendar periods, then turns it into a
 * DataTable for display. GetRelatorioAsync finds each sale line's entity, joins it to its sale for
 * the emission date, and sums the chosen value per entity and date. It then buckets those sums
 * into the given periods and folds them into one ElementoEvolucaoDetalhada per entity, carrying a
 * total and a mean. GetDataTableAsync takes those rows and the same periods, lays out fixed,
 * per-period and optional comparison columns, and fills them by position. Progress is reported at
 * 0.2 and 0.4 by the first call and at 1 by the second.
 */
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Entidade = ValraRen.VirtualDatabase.DataModel.Entidade;

using ValraRen.VirtualDatabase.Services;
using ValraRen.Model.Elemento;
using System.Data;
using Cyreren.Helpers.Datas;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.VirtualDatabase.Model;
using Serilog;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Services;

namespace ValraRen.Views.Modulos.Historico.LinhaDoTempo.Visualizacoes
{
    public static class RepositorioLinhaDoTempo
    {
        public static async Task<List<ElementoEvolucaoDetalhada>> GetRelatorioAsync(Database virtualDatabase, eTipoSelecao tipoRelatorio, IList<PeriodoCalendario> periodos, eTipoSelecao tipoValor, IProgress<double> progresso)
        {
            try
            {
                if (virtualDatabase is null)
                    throw new ArgumentException("VirtualDatabase obrigatório", nameof(virtualDatabase));

                if (periodos is null)
                    throw new ArgumentException("Período obrigatório", nameof(periodos));

                // The sequence is materialized with ToList so the period step, which filters it
                // once per period, does not rerun the joins.
                var entidadesDatasValores = await Task.Run(async () => (await GetEntidadeDataValor(virtualDatabase, tipoRelatorio, tipoValor)).ToList());
                progresso?.Report(.2);

                // Stays lazy here; the entity grouping runs when the ToList inside the final
                // Task.Run enumerates it.
                var entidadesPeriodosValores = await Task.Run(() => GetEntidadePeriodoValor(periodos, entidadesDatasValores));
                progresso?.Report(.4);

                Log.Information("[Gera relatório linha do tempo]: Concluído com sucesso");
                return await Task.Run(() => GetLinhasTabela(entidadesPeriodosValores).ToList());
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Gera relatório linha do tempo]: Erro");
                // Rethrows the same exception after logging, so callers still see the failure with
                // its original stack.
                throw;
            }
        }

        public static async Task<DataTable> GetDataTableAsync(List<ElementoEvolucaoDetalhada> linhasTabela, IList<PeriodoCalendario> periodos, eTipoSelecao tipoValor, eTipoEvolucao tipoEvolucao, IProgress<double> progresso)
        {
            Log.Information("[Gera relatório linha do tempo]: Iniciando");

            try
            {
                // Maps the value selection to the CLR type used for the value, total, mean and
                // difference columns.
                var tipo = SelecaoHelpers.GetType(tipoValor);
                var tabela = await GetTabelaEvolucaoAsync(linhasTabela, periodos, tipo, tipoEvolucao);

                progresso?.Report(1);
                Log.Information("[Gera relatório linha do tempo]: Concluído com sucesso");

                return tabela;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Gera relatório linha do tempo]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Gera relatório linha do tempo]: Finalizado");
            }
        }

        private static IEnumerable<ElementoEvolucaoDetalhada> GetLinhasTabela(IEnumerable<EntidadePeriodoValor> entidadesPeriodosValores)
        {
            // Each entity gets one row whose dictionary maps period to value. If the periods list
            // repeats a period, ToDictionary throws on the duplicate key.
            return entidadesPeriodosValores
                .GroupBy(epv => epv.Entidade, epv => new { epv.Periodo, epv.Valor })
                .Select(g => GetLinhaTabelaTempo(g.Key, g.ToDictionary(x => x.Periodo, x => x.Valor)));
        }

        private static ElementoEvolucaoDetalhada GetLinhaTabelaTempo(Entidade entidade, Dictionary<PeriodoCalendario, decimal> periodosValores)
        {
            // The total covers every period passed in, including zero-valued ones.
            var valorTotal = periodosValores.Sum(x => x.Value);
            var valorMedio = GetMedia(periodosValores, valorTotal);
            return new ElementoEvolucaoDetalhada(entidade, valorTotal, valorMedio, periodosValores);
        }
            
        /// <summary>
        /// Averages over the span from the first to the last nonzero period, in the dictionary's
        /// enumeration order, so leading and trailing zeros don't lower the mean. For example,
        /// values 0, 10, 0, 20, 0 give a span of the middle three periods and a mean of 30 / 3 =
        /// 10. A row that is all zeros returns 0.
        /// </summary>
        private static decimal GetMedia(Dictionary<PeriodoCalendario,decimal> periodosValores, decimal valorTotal)
        {
            var periodos = periodosValores
                .Select(x => new { Periodo = x.Key, Valor = x.Value })
                .ToList();

            var primeiroPeriodoComValor = periodos.FirstOrDefault(x => x.Valor != 0)?.Periodo;
            var ultimoPeriodoComValor = periodos.LastOrDefault(x => x.Valor != 0)?.Periodo;

            var qtdPeriodosNoIntervalo = 0;

            if (primeiroPeriodoComValor == null)
                return 0;

            if (ultimoPeriodoComValor == null)
                return 0;

            foreach (var item in periodos)
            {
                // Periods are placed in the span by their start date, with both ends inclusive.
                if (item.Periodo.Inicial >= primeiroPeriodoComValor.Inicial && item.Periodo.Inicial <= ultimoPeriodoComValor.Inicial)
                    qtdPeriodosNoIntervalo++;
            }

            if (qtdPeriodosNoIntervalo == 0)
                return 0;

            return valorTotal / qtdPeriodosNoIntervalo;
        }

        private static async Task<IEnumerable<EntidadeDataValor>> GetEntidadeDataValor(Database virtualDatabase, eTipoSelecao tipoRelatorio, eTipoSelecao tipoValor)
        {
            var entidadesVendasProdutos = (await GetEntidadeVendaProduto(virtualDatabase, tipoRelatorio));

            // Joins each sale line's entity to its VendasProduto record by ID, then to the sale by
            // VendaID, to get the emission date. Lines with no matching record on either side are
            // dropped by the inner joins.
            return entidadesVendasProdutos
                        .Join(virtualDatabase.VendasProduto,
                              vp => vp.VendaProduto.ID,
                              vendasProduto => vendasProduto.ID,
                              (vpe, vendasProduto) => new { vpe, vendasProduto })
                            .Join(virtualDatabase.Vendas,
                              a => a.vendasProduto.VendaID,
                              vendas => vendas.ID,
                              (a, vendas) => new { a, vendas })
                            .Select(a => new
                            {
                                Entidade = a.a.vpe.Entidade,
                                Data = a.vendas.Emissao,
                                VendasProduto = a.a.vendasProduto
                            })
                                .GroupBy(a => new
                                {
                                    Entidade = a.Entidade,
                                    Emissao = a.Data,
                                }, a => a.VendasProduto)
                            .Select(g => new EntidadeDataValor(g.Key.Entidade, g.Key.Emissao, g.Sum(x => (decimal)SelecaoHelpers.GetValor(tipoValor, x))));
        }

        private static async Task<IEnumerable<EntidadeVendaProduto>> GetEntidadeVendaProduto(Database virtualDatabase, eTipoSelecao tipoRelatorio)
        {
            // Value on the nullable TipoBanco throws if the element for this selection has none.
            var tipoBanco = ElementoFactory.GetElemento(tipoRelatorio, virtualDatabase).TipoBanco.Value;

            return await EntidadeFactory
                        .GetNovaInstanciaDeEntidade(tipoBanco)
                        .GetVendasProdutosAsync(virtualDatabase, true);
        }

        private static IEnumerable<EntidadePeriodoValor> GetEntidadePeriodoValor(IList<PeriodoCalendario> periodos, IList<EntidadeDataValor> vendasEntidadeData)
        {
            // Uses every entity seen in any period, so each entity yields an entry for every
            // period, with 0 where it had no sales. This keeps all rows the same length for the
            // positional fill of the table.
            var entidades = vendasEntidadeData.Select(x => x.Entidade).Distinct().ToList();
            var valorPeriodoAnterior = 0m;

            foreach (var periodo in periodos)
            {
                var entidadesValores = vendasEntidadeData
                    .Where(x => x.Data >= periodo.Inicial && x.Data <= periodo.Final)
                    .GroupBy(x => x.Entidade)
                    .Select(x => new { Entidade = x.Key, Valor = x.Sum(v => v.Valor) })
                    .ToDictionary(x => x.Entidade, x => x.Valor);
                                
                foreach (var entidade in entidades)
                {
                    // An entity with no sales in this period gets 0 rather than being skipped.
                    var valor = entidadesValores.ContainsKey(entidade) ? entidadesValores[entidade] : 0;

                    var evolucao = CalculadoraKPI.Evolucao(valor, valorPeriodoAnterior);
                    var diferenca = valor - valorPeriodoAnterior;

                    valorPeriodoAnterior = valor;

                    yield return new EntidadePeriodoValor(entidade, periodo, valor, diferenca, evolucao);
                }
            }
        }

        private static async Task<DataTable> GetTabelaEvolucaoAsync(IList<ElementoEvolucaoDetalhada> linhasTabelaTempo, IList<PeriodoCalendario> periodos, Type tipoValor, eTipoEvolucao tipoEvolucao)
        {
            var tabela = new DataTable();

            // Reads how many periods make up a year from the first value of the first row. An
            // empty row list, or a first row with no values, throws here.
            var periodosPorAno = linhasTabelaTempo[0].Valores.ElementAt(0).Key.PeriodosPorAno;

            // Runs on a pool thread. Columns are built before rows are filled, because the fill
            // addresses cells by name and by column index.
            var task = Task.Run(() =>
            {
                GetTabelaEvolucaoNovaAsync();
                GetTabelaEvolucaoValoresAsync();
            });

            await task;

            return tabela;

            void GetTabelaEvolucaoNovaAsync()
            {
                tabela.Columns.Add("EntidadeID", typeof(int));
                tabela.Columns.Add("EntidadeNome", typeof(string));
                tabela.Columns.Add("Total", tipoValor);
                tabela.Columns.Add("Média", tipoValor);

                var i = 1;

                foreach (var periodo in periodos)
                {
                    AdicionaColunaPeriodo(periodo);
                    
                    // Because && binds tighter than ||, this reads as (PeriodoAnterior and not the
                    // first period) or (AnoAnterior and past the first year). For example, with 12
                    // periods per year and AnoAnterior, the 13th period is the first to get
                    // difference and evolution columns.
                    if (tipoEvolucao == eTipoEvolucao.PeriodoAnterior && i > 1 || (tipoEvolucao == eTipoEvolucao.AnoAnterior && i > periodosPorAno))
                    {
                        AdicionaColunaDiferenca(periodo);
                        AdicionaColunaEvolucao(periodo);
                    }

                    i++;
                }
            }

            void AdicionaColunaPeriodo(Periodo periodo)
            {
                // The column name swaps "/" for "-", while the caption keeps the period's original
                // text for display.
                var nomeColunaPeriodo = periodo.ToString().Replace("/", "-");

                var coluna = new DataColumn(nomeColunaPeriodo, tipoValor)
                {
                    Caption = periodo.ToString()
                };

                tabela.Columns.Add(coluna);
            }

            void AdicionaColunaDiferenca(Periodo periodo)
            {
                // The escaped, lowercased name with a prefix keeps these columns from colliding
                // with the period columns.
                var nomeColunaDiferenca = Uri.EscapeDataString("diferenca-" + periodo.ToString()).ToLower();

                var coluna = new DataColumn(nomeColunaDiferenca, tipoValor)
                {
                    Caption = "Diferença",
                };

                tabela.Columns.Add(coluna);
            }

            void AdicionaColunaEvolucao(Periodo periodo)
            {
                var nomeColunaEvolucao = Uri.EscapeDataString("evolucao-" + periodo.ToString()).ToLower();

                // Evolution is stored as float regardless of the value type, matching what
                // CalculadoraKPI.Evolucao returns.
                var coluna = new DataColumn(nomeColunaEvolucao, typeof(float))
                {
                    Caption = "Evolução"
                };

                tabela.Columns.Add(coluna);
            }

            void GetTabelaEvolucaoValoresAsync()
            {
                // Rows are added sorted by entity, not in the order the report produced them.
                foreach (var linhaTabelaTempo in linhasTabelaTempo.OrderBy(x => x.Entidade))
                {
                    var linha = tabela.NewRow();

                    linha["EntidadeID"] = linhaTabelaTempo.Entidade.ID;
                    linha["EntidadeNome"] = linhaTabelaTempo.Entidade.Nome;
                    linha["Total"] = linhaTabelaTempo.ValorTotal;
                    linha["Média"] = linhaTabelaTempo.ValorMedio;

                    decimal valorPeriodoAnterior = 0;
                    var i = 0;
                    // Starts at index 4, after EntidadeID, EntidadeNome, Total and Média. Each
                    // period then takes one column, or three when comparison columns follow it.
                    var j = 4;

                    foreach (var valores in linhaTabelaTempo.Valores)
                    {
                        linha[j++] = valores.Value;

                        // Uses the same rule as the column layout, with a zero-based i, so i > 0
                        // and i >= periodosPorAno line up with the i > 1 and i > periodosPorAno
                        // checks there.
                        if ((tipoEvolucao == eTipoEvolucao.PeriodoAnterior && i > 0) || ((tipoEvolucao == eTipoEvolucao.AnoAnterior && i >= periodosPorAno)))
                        {
                            // The comparison value is the immediately preceding period or the one
                            // a year earlier, found by position in Valores. For example, with 12
                            // periods per year, index 14 compares against index 2.
                            valorPeriodoAnterior = tipoEvolucao == eTipoEvolucao.PeriodoAnterior ? linhaTabelaTempo.Valores.ElementAt(i - 1).Value : i >= periodosPorAno ? linhaTabelaTempo.Valores.ElementAt(i - periodosPorAno).Value : 0;

                            linha[j++] = valores.Value - valorPeriodoAnterior;
                            // Difference and evolution are written into the two columns right
                            // after this period's value column.
                            linha[j++] = CalculadoraKPI.Evolucao(valores.Value, valorPeriodoAnterior);
                        }

                        i++;
                    }

                    tabela.Rows.Add(linha);
                }
            }

        }

        /// <summary>
        /// Holds one entity's value in one period, along with the change and evolution against the
        /// value that came before it in the period loop.
        /// </summary>
        private class EntidadePeriodoValor
        {
            public Entidade Entidade { get; set; }

            public PeriodoCalendario Periodo { get; set; }

            public decimal Valor { get; set; }
            public decimal Diferenca { get; set; }

            public float Evolucao { get; set; }

            public bool EvolucaoPositiva => Evolucao > 0;

            public EntidadePeriodoValor(Entidade elemento, PeriodoCalendario periodo, decimal valor, decimal diferenca, float evolucao)
            {
                Entidade = elemento;
                Periodo = periodo;
                Valor = valor;
                Diferenca = diferenca;
                Evolucao = evolucao;
            }
        }
        /// <summary>
        /// Holds one entity's summed value on a single emission date; this is the input to period
        /// bucketing.
        /// </summary>
        private class EntidadeDataValor
        {
            public EntidadeDataValor(Entidade entidade, DateOnly data, decimal valor)
            {
                Entidade = entidade;
                Data = data;
                Valor = valor;
            }
            public Entidade Entidade { get; set; }
            public DateOnly Data { get; set; }
            public decimal Valor { get; set; }
        }
    }
}
