/*
 * Shows one day's sales total, its change against an earlier value, and a column chart of daily
 * values for the days before it. Assigning Options runs OnOptionsChanged, which copies the totals,
 * builds the change text and, when a database is supplied, calls EvolucaoServices for each day
 * from twenty days before Dia up to Dia. Those results fill the X labels, the collection behind
 * the column series, and UltimosDias. The constructor builds the axes first, so the loading code
 * can assume XAxes[0] exists. Clicking a column maps its position back to a period in UltimosDias
 * and raises AdicionarAba with a sales report page for that day.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using LiveChartsCore;
using LiveChartsCore.Kernel.Sketches;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using PropertyChanged;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Helpers.Extensions;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Pagina;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Valor
{

    /// <summary>
    /// Inputs for the control, passed in one object. The control reads them only when a different
    /// instance is assigned to Options, so changing a property on the current instance does not
    /// refresh it.
    /// </summary>
    public class ValorOptions
    {
        public required DateOnly Dia { get; init; }
        public required decimal ValorTotal { get; init; }
        public required decimal ValorAnterior { get; init; }
        public required float EvolucaoSemana { get; init; }
        public required DateOnly? DataAnterior { get; init; }
        /// <summary>
        /// When null, no chart data is loaded and clicking a column does nothing.
        /// </summary>
        public required Database? VirtualDatabase { get; set; } 
    }

    [AddINotifyPropertyChangedInterface]
    public partial class ValorControl : UserControl
    {
        public bool TelaGrande
        {
            get => (bool)GetValue(TelaGrandeProperty);
            set => SetValue(TelaGrandeProperty, value);
        }

        public static readonly DependencyProperty TelaGrandeProperty =
            DependencyProperty.Register(nameof(TelaGrande), typeof(bool), typeof(ValorControl), new FrameworkPropertyMetadata(false));

        public ValorOptions Options
        {
            get => (ValorOptions)GetValue(OptionsProperty);
            set => SetValue(OptionsProperty, value);
        }

        public static readonly DependencyProperty OptionsProperty =
            DependencyProperty.Register(nameof(Options), typeof(ValorOptions), typeof(ValorControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnOptionsChanged));

        /// <summary>
        /// WPF needs a static callback, so this one passes the change on to the instance method.
        /// </summary>
        private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as ValorControl)?.OnOptionsChanged();
        }

        /// <summary>
        /// Each read creates a new series with its own handlers. Every series created this way is
        /// bound to the same _seriesVendasUltimosDias collection.
        /// </summary>
        public ISeries[] Series => GetSeries();
        public List<Axis> XAxes { get; private set; } = new();
        public List<Axis> YAxes { get; private set; } = new();

        /// <summary>
        /// The collection raises its own change notifications and the field is never replaced, so
        /// no property notification is needed.
        /// </summary>
        [DoNotNotify] private readonly ObservableCollection<decimal> _seriesVendasUltimosDias = new();

        /// <summary>
        /// Becomes true after the first successful load and is never set back to false.
        /// </summary>
        public bool VendasNosUltimosDiasCarregadas { get; private set; }

        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

        /// <summary>
        /// Matches the chart columns by position, so a column's X index selects its period here.
        /// </summary>
        public Periodo[] UltimosDias { get; private set; } = Array.Empty<Periodo>();

        public decimal ValorTotal { get; private set; }
        public decimal ValorAnterior { get; private set; }
        public float EvolucaoSemana { get; private set; }
        public string? EvolucaoSemanaFormatada { get; set; }
        public DateOnly? DataAnterior { get; private set; }

        public ValorControl()
        {
            InitializeComponent();

            IniciaGraficoHistorico();
        }

        private void OnOptionsChanged()
        {
            if (Options == null)
                return;

            ValorTotal = Options.ValorTotal;
            ValorAnterior = Options.ValorAnterior;
            EvolucaoSemana = Options.EvolucaoSemana;
            DataAnterior = Options.DataAnterior;

            // Example: ValorTotal 1200 and ValorAnterior 1000 give a variation of 200, shown in
            // currency with a leading "+", and EvolucaoSemana 0.2 gives "20% (+200)". Negative
            // values get their minus sign from the currency format. A variation of exactly zero
            // shows "-", whatever EvolucaoSemana holds.
            decimal variacao = ValorTotal - ValorAnterior;
            string variacaoFormatada = $"{(variacao > 0 ? "+" : "")}{variacao:C}";
            EvolucaoSemanaFormatada = variacao == 0 ? "-" : $"{EvolucaoSemana:P0} ({variacaoFormatada})";

            // Without a database the chart keeps its previous data, because nothing is cleared
            // here.
            if (Options.VirtualDatabase is not null)
                LoadGraficoEvolucaoDia(Options.Dia, Options.VirtualDatabase);
        }

        private void LoadGraficoEvolucaoDia(DateOnly dia, Database database)
        {
            // Returns before any field changes, so earlier chart data stays and the loaded flag is
            // left as it was.
            if (!database.PossuiValor) return;

            Model.Elemento.Valor valor = new(database);
            // The selector turns each date into a one-day Periodo, so each column is one day.
            var evolucaoUltimosDias = EvolucaoServices.GetEvolucao(database, dia.AddDays(-20), dia, data => new Periodo(data, data), valor).ToList();

            UltimosDias = evolucaoUltimosDias.Select(x => x.periodo).ToArray();

            CarregaLabels(evolucaoUltimosDias.Select(x => x.periodo));
            CarregaSeries(evolucaoUltimosDias.Select(x => x.valor));

            void CarregaLabels(IEnumerable<Periodo> periodos)
            {
                // Labels are the dates without the year, in lower case, in the same order as the
                // values.
                XAxes[0].Labels = periodos.Select(x => x.Inicial.ConverteParaStringSemAno().ToLower()).ToArray();
            }

            void CarregaSeries(IEnumerable<decimal> valores)
            {
                // Replaces the contents in place, because the series already holds a reference to
                // this collection.
                _seriesVendasUltimosDias.Clear();
                _seriesVendasUltimosDias.AddRange(valores);
            }

            VendasNosUltimosDiasCarregadas = true;
        }

        /// <summary>
        /// Called from the constructor. Reads colours and the font from application resources and
        /// parses the colours with SKColor.Parse.
        /// </summary>
        private void IniciaGraficoHistorico()
        {
            XAxes = new List<Axis>
            {
                new()
                {
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))!),
                        FontFamily = Application.Current.FindResource("DemiBold").ToString(),
                        IsAntialias = true
                    },
                    TextSize = 11,
                    NamePadding = new LiveChartsCore.Drawing.Padding(0, -10, 0, 0)
                }
            };

            YAxes = new List<Axis>
            {
                new()
                {
                    // Y-axis labels use the current culture's currency format.
                    Labeler = valor => valor.ToString("C"),
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))!),
                        FontFamily = Application.Current.FindResource("DemiBold").ToString(),
                        IsAntialias = true
                    },
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))!)),
                    TextSize = 11
                }
            };
        }

        private ISeries[] GetSeries()
        {
            // Base fill for the columns; ColumnSeries_PointCreated then sets a colour on each
            // column.
            var corColuna = SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString()!);

            var series = new ColumnSeries<decimal>
            {
                Name = "Valor",
                Values = _seriesVendasUltimosDias,
                Fill = new SolidColorPaint(corColuna),
                ZIndex = 2,
                YToolTipLabelFormatter = value => value.Coordinate.PrimaryValue.ToString("C"),
                DataLabelsFormatter = value =>
                {
                    // Each column's data label is its X-axis date, or empty when there are no
                    // labels yet.
                    if (XAxes is not { Count: > 0 } || XAxes[0].Labels is null)
                        return "";

                    // The secondary coordinate is the column's position, which is also its index
                    // in the labels.
                    int index = Convert.ToInt32(value.Coordinate.SecondaryValue);

                    // An index past the end of the labels gives an empty label, so no exception is
                    // thrown.
                    return index < XAxes[0].Labels!.Count ? XAxes[0].Labels![index] ?? "" : "";
                }
            };

            series.DataPointerDown += ColumnSeries_DataPointerDown;
            series.PointCreated += ColumnSeries_PointCreated;

            return new ISeries[] { series };
        }

        private void ColumnSeries_DataPointerDown(IChartView chart, IEnumerable<LiveChartsCore.Kernel.ChartPoint<decimal, LiveChartsCore.SkiaSharpView.Drawing.Geometries.RoundedRectangleGeometry, LiveChartsCore.SkiaSharpView.Drawing.Geometries.LabelGeometry>> points)
        {
            // A report needs the database's filters, so clicks do nothing without one.
            if (Options.VirtualDatabase is null)
                return;

            // Only the first point under the pointer is used. Its position selects the day whose
            // report opens.
            var intervalo = UltimosDias[Convert.ToInt32(points.First().Coordinate.SecondaryValue)];
            var configuracoes = new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Pedido);

            var novaAba = new PaginaView(
                eModulo.RelatorioVendas,
                configuracoes,
                Options.VirtualDatabase.Filtros.ToList(),
                intervalo);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(novaAba));
        }

        /// <summary>
        /// The last column, the selected day, uses CorPadrao and earlier columns use
        /// CorPadraoLight. The colour is looked up through the control's own resources.
        /// </summary>
        private void ColumnSeries_PointCreated(LiveChartsCore.Kernel.ChartPoint<decimal, LiveChartsCore.SkiaSharpView.Drawing.Geometries.RoundedRectangleGeometry, LiveChartsCore.SkiaSharpView.Drawing.Geometries.LabelGeometry> obj)
        {
            // The visual may not exist yet when the point is created, so there is nothing to
            // colour.
            if (obj.Visual == null)
                return;

            var corFundoColunaFinal = obj.Index == _seriesVendasUltimosDias.Count - 1 ? "CorPadrao" : "CorPadraoLight";
            obj.Visual.Fill = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource(corFundoColunaFinal))!));
        }
    }
}
