/*
 * Builds the data behind a weekly sales summary screen. LoadSemanaAsync filters the in-memory
 * sales and sale items to the selected week and to the comparison week. It then refreshes the
 * comparison descriptions and runs the period, representative, novelty and indicator loads at the
 * same time, building the sales map afterwards if it is visible. Navigation commands step one day
 * past either edge of the current week, and each comparison type derives its comparison week from
 * the current week through a factory.
 */
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Helpers;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Acompanhamento.Controls.MapaVendas;
using ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using SkiaSharp;
using System.Windows;
using System.Windows.Input;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    public partial class ResumoSemanaVM
    {
        /// <summary>
        /// Builds one horizontal bar series bound to _seriesRepresentantesAtendimentos. The colors
        /// come from the application resources "CorPadrao" and "TextoSecundario", parsed as Skia
        /// colors, so both resources must hold parseable color strings.
        /// </summary>
        private ISeries[] GetSeriesRepresentantesAtendimentos()
        {
            return
            [
                new RowSeries<int>
                {
                    Values = _seriesRepresentantesAtendimentos,
                    Name = "Representante",
                    Stroke = null,
                    YToolTipLabelFormatter = point => $"{point.Model:N0}",
                    DataLabelsFormatter = point => $"{point.Model:N0}",
                    DataLabelsPaint = new SolidColorPaint(SKColor.Parse(Application.Current.FindResource("TextoSecundario").ToString()!)),
                    DataLabelsSize = 11,
                    DataLabelsPosition = DataLabelsPosition.Middle,
                    Fill = new SolidColorPaint(SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString()!))
                }
            ];
        }

        private void CarregaPermissoes()
        {
            ValorVisivel = _virtualDatabase.PossuiValor;
        }

        public async Task LoadSemanaAsync(Periodo semana, Periodo semanaAnterior)
        {
            Carregando = true;
            try
            {
                // The week's sales go into a field rather than a local because the parameterless
                // LoadMapa reuses them. Sale items are kept through an inner join on VendaID, so
                // items whose sale falls outside the week drop out.
                _vendasDaSemana = _virtualDatabase.VendasForaPeriodo.Where(venda => semana.PossuiData(venda.Emissao)).ToList();
                var vendasProdutoDaSemana = _virtualDatabase.VendasProdutoForaPeriodo.Join(_vendasDaSemana, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => vendaProduto).ToList();

                // With no comparison week, both previous lists are empty, so the indicators get
                // empty collections instead of null.
                var vendasSemanaAnterior = semanaAnterior is null ? [] : _virtualDatabase.VendasForaPeriodo.Where(venda => semanaAnterior.PossuiData(venda.Emissao)).ToList();
                var vendasProdutosSemanaAnterior = semanaAnterior is null ? [] : _virtualDatabase.VendasProdutoForaPeriodo.Join(vendasSemanaAnterior, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => vendaProduto).ToList();

                Carregando = false;

                // Each comparison option's description is recomputed against the week just loaded,
                // so it shows the range it would compare against.
                AtualizaDescricoesTiposComparacoes(semana);

                // All four loads read the same lists. Representatives and novelties run on
                // thread-pool threads through Task.Run. If any load throws, WhenAll rethrows after
                // every task ends and the map step is skipped.
                await Task.WhenAll(
                    CarregarVendasPeriodoAtualAsync(semana, _vendasDaSemana, vendasProdutoDaSemana),
                    Task.Run(() => CarregaRepresentantes(semana, _vendasDaSemana)),
                    Task.Run(() => CarregaNovidades(semana, _vendasDaSemana)),
                    CarregarIndicadoresAsync(_vendasDaSemana, vendasProdutoDaSemana, vendasSemanaAnterior, vendasProdutosSemanaAnterior)
                );

                TelaCarregada = true;
                // The map is built only while visible; LoadMapa() can build it later from the
                // stored week sales.
                if (MapaVisivel)
                    LoadMapa(semana, _vendasDaSemana);
            }
            catch
            {
                throw;
            }
            finally
            {
                // Both flags are reset even when a load fails, so the screen always leaves the
                // loading state; the catch only rethrows.
                Carregando = false;
                TelaCarregada = true;
            }
        }

        /// <summary>
        /// Keeps elements the user can access, minus four selection types and three categories. It
        /// builds one Indicador per element in parallel from the current and previous lists, then
        /// sorts by the type's GetOrder, so the result order does not depend on the parallel run.
        /// </summary>
        private List<Indicador> GetIndicadores(List<Venda> vendas, List<VendaProduto> vendasProduto, List<Venda> vendasAnteriores, List<VendaProduto> vendasProdutoAnteriores)
        {
            var naoExibir = new[]
            {
                eTipoSelecao.PedidosPorDiaDaSemana,
                eTipoSelecao.TempoDeVidaCliente,
                eTipoSelecao.FrequenciaCompraClienteDia,
                eTipoSelecao.TipoOperacao
            };

            var naoExibirCategorias = new[]
            {
                eCategoriaElemento.KPIClientes,
                eCategoriaElemento.KPIPeriodo,
                eCategoriaElemento.Data
            };

            var indicadores = ElementoFactory.GetElementos(_virtualDatabase).Where(elemento => elemento.PossuiAcesso && !naoExibir.Contains(elemento.TipoElemento) && !naoExibirCategorias.Contains(elemento.CategoriaElemento)).AsParallel()
                .Select(elemento => new Indicador(elemento, _virtualDatabase, vendas, vendasProduto, vendasAnteriores, vendasProdutoAnteriores))
                .OrderBy(tipo => tipo.TipoSelecao.GetOrder()).ToList();

            return indicadores;
        }

        private Periodo GetUltimaSemanaVendas()
        {
            // The latest emission date across all sales picks the week, limited to the allowed
            // period. Max throws if TodasVendas is empty.
            return Cyreren.Helpers.Datas.Semana.GetSemana(_virtualDatabase.TodasVendas.Max(v => v.Emissao), _virtualDatabase.PeriodoPermitido);
        }

        public ICommand IrParaDataAnterior => new Command(() =>
        {
            if (Semana is null)
                return;

            // One day before the current start falls in the previous week, which GetSemana
            // resolves within the allowed period. Each read of the property creates a new Command.
            Semana = Cyreren.Helpers.Datas.Semana.GetSemana(Semana.Inicial.AddDays(-1), _virtualDatabase.PeriodoPermitido);
        });

        public ICommand IrParaProximaData => new Command(() =>
        {
            if (Semana is null)
                return;

            // One day after the current end falls in the next week.
            Semana = Cyreren.Helpers.Datas.Semana.GetSemana(Semana.Final.AddDays(1), _virtualDatabase.PeriodoPermitido);
        });

        /// <summary>
        /// Obtém os tipos de comparação disponíveis para a semana.
        /// </summary>
        private static List<TipoComparacaoSemanaItem> GetTiposComparacoes()
        {
            return TipoComparacaoSemanaFactory.GetTiposComparacao().ToList();
        }

        private void AtualizaSemanaAnterior()
        {
            if (Semana is null)
                return;

            // The comparison week follows the selected comparison type. Nothing changes while no
            // week is selected.
            SemanaAnterior = TipoComparacaoSemanaFactory.GetTipoComparacao(TipoComparacaoSemana.TipoComparacao).GetSemanaAnterior(Semana, _virtualDatabase.PeriodoPermitido);
        }

        private void AtualizaDescricoesTiposComparacoes(Periodo semana)
        {
            if (TiposComparacoes is null)
                return;

            foreach (var tipo in TiposComparacoes)
            {
                // ano holds the comparison week that this option would produce for the given week.
                var ano = TipoComparacaoSemanaFactory.GetTipoComparacao(tipo.TipoComparacao).GetSemanaAnterior(semana, _virtualDatabase.PeriodoPermitido);
                tipo.DataFormatada = GetDescricao(ano);
            }
        }

        private static string GetDescricao(Periodo semana)
        {
            if (semana is null)
                return "";

            // The year is shown only when the week starts in a year other than the current one.
            var dataFormatada = semana.Inicial.GetRangeString(semana.Final, new()
            {
                IncluiAno = semana.Inicial.Year != DateTime.Today.Year
            });

            // When start and end share a weekday, as in a single-day period, one abbreviated name
            // is shown; otherwise it reads "start a end".
            var diaDaSemana = semana.Inicial.DayOfWeek == semana.Final.DayOfWeek ? semana.Inicial.GetNomeDiaDaSemanaAbreviado() : $"{semana.Inicial.GetNomeDiaDaSemanaAbreviado()} a {semana.Final.GetNomeDiaDaSemanaAbreviado()}";

            return $"{dataFormatada} ({diaDaSemana})";
        }

        public record DescricaoRepresentantesSemAtendimentoRecord(string Parte1, string Parte2);
        /// <summary>
        /// Rebuilds the map from the stored week sales, and does nothing until a week is selected.
        /// </summary>
        public void LoadMapa()
        {
            if (Semana is null)
                return;

            LoadMapa(Semana, _vendasDaSemana);
        }
        public void LoadMapa(Periodo semana, List<Venda> vendasDaSemana)
        {
            // A new options object replaces the map's whole input at once.
            MapaVendasOptions = new()
            {
                Database = _virtualDatabase,
                Periodo = semana,
                Vendas = vendasDaSemana
            };
        }

        internal static string AtendimentosPorMesTexto(int? atendimentosPorMes)
        {
            if (atendimentosPorMes is null)
                return "";

            // A null count gives an empty string. Any count below 1 reads as less than one client,
            // 1 uses the singular, and 5 gives "5 clientes".
            if (atendimentosPorMes < 1)
                return "Menos de 1 cliente";

            if (atendimentosPorMes == 1)
                return "1 cliente";

            return $"{atendimentosPorMes} clientes";
        }
    }
}
