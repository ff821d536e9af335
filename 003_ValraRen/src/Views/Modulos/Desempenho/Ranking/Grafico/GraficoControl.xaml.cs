/*
 * A WPF control that draws a ranking as a horizontal LiveCharts bar chart, one bar per entry of
 * RankingItens, whose values are converted to decimal. Atualiza is the single refresh path: it
 * rebuilds the labels, rebuilds Series only when ElementoValor or Legenda has changed, then
 * PreencheGrafico refills the shared _series collection and replaces both axes. Setting
 * RankingItens calls Atualiza through its dependency property callback. Changing Legenda or
 * QuantidadeItensGrafico refreshes and saves preferences only once GraficoIniciado is true. On
 * Loaded, both values are read from the saved preferences.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using LiveChartsCore;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing.Geometries;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using SkiaSharp;
using SolidColorPaint = LiveChartsCore.SkiaSharpView.Painting.SolidColorPaint;

namespace ValraRen.Views.Modulos.Desempenho.Ranking.Grafico
{
    public partial class GraficoControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Bound as Values of the RowSeries built in GetSeries; it is cleared and refilled in
        /// place, so a rebuilt series and an old one read the same instance.
        /// </summary>
        private readonly System.Collections.ObjectModel.ObservableCollection<decimal> _series = [];
        /// <summary>
        /// Together with _legendaAnterior, remembers what the current Series was built for;
        /// Atualiza compares by reference, so a different but equal element still forces a rebuild.
        /// </summary>
        private IElemento _elementoValorAnterior;
        private eLegendaGrafico _legendaAnterior;
        private Func<double, string> _formatLegendaGrafico;
        /// <summary>
        /// Sum over every ranking entry, not only the bars shown, so percentages are shares of the
        /// whole ranking: values 50, 30, 20 with two bars label 50.00% and 30.00%.
        /// </summary>
        private decimal _valorTotal;
        private string[] _labels;

        /// <summary>
        /// Only RankingItens has a change callback; assigning ElementoValor alone redraws nothing
        /// until the next Atualiza.
        /// </summary>
        public static readonly DependencyProperty RankingItensProperty = DependencyProperty.Register(nameof(RankingItens), typeof(List<(Entidade, object)>), typeof(GraficoControl), new FrameworkPropertyMetadata(null, OnPropriedadeChanged));
        public static readonly DependencyProperty ElementoValorProperty = DependencyProperty.Register(nameof(ElementoValor), typeof(IElemento), typeof(GraficoControl), new FrameworkPropertyMetadata(null));

        public List<(Entidade, object)> RankingItens
        {
            get => (List<(Entidade, object)>)GetValue(RankingItensProperty);
            set => SetValue(RankingItensProperty, value);
        }

        public IElemento ElementoValor
        {
            get => (IElemento)GetValue(ElementoValorProperty);
            set => SetValue(ElementoValorProperty, value);
        }
        
        public eLegendaGrafico Legenda
        {
            get;
            set
            {
                // Equality guard keeps a repeated assignment from redrawing and rewriting
                // preferences.
                if (field == value) return;
                field = value;
                OnLegendaChanged();
            }
        }

        public List<LegendaGrafico> LegendasGrafico => GetLegendasGrafico();
        
        public SolidColorBrush CorValor => GetCorValor(ElementoValor);
        
        /// <summary>
        /// Money columns use the DinheiroPositivo resource converted to a brush; if that conversion
        /// gives null, the Texto brush is used instead.
        /// </summary>
        private SolidColorBrush GetCorValor(IElemento elementoValor)
        {
            return elementoValor.EstiloTotalColuna == eEstiloTotalColuna.Dinheiro ?
                (Application.Current.FindResource("DinheiroPositivo").ToString()?.ToBrush() ?? (SolidColorBrush)Application.Current.FindResource("Texto"))
                : Application.Current.FindResource("Texto").ToString()?.ToBrush() ?? (SolidColorBrush)Application.Current.FindResource("Texto");
        }

        public new event PropertyChangedEventHandler PropertyChanged;
        
        public void OnLegendaChanged()
        {
            // While false, nothing has been drawn yet, so assignments made by CarregarPreferencias
            // neither redraw nor save back the values just loaded.
            if (!GraficoIniciado) return;
            Atualiza();
            SalvaPreferencias();
        }

        public int QuantidadeItensGrafico
        {
            get;
            set
            {
                if (field == value) return;
                field = value;
                OnQuantidadeItensGraficoChanged();
            }
        }

        public List<TopItem> TopItens => GetTopItens();
        
        public void OnQuantidadeItensGraficoChanged()
        {
            if (!GraficoIniciado) return;
            Atualiza();
            SalvaPreferencias();
        }

        public GraficoControl()
        {
            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // If RankingItens was set before loading, Atualiza already ran with
            // QuantidadeItensGrafico at 0 (no bars); the assignments here then trigger a real
            // redraw and also save the preferences.
            CarregarPreferencias();
            return;

            void CarregarPreferencias()
            {
                var preferencias = Preferencias.GetPreferencias();
                QuantidadeItensGrafico = preferencias.Desempenho_Ranking_Quantidade_Itens_Grafico;
                Legenda = preferencias.Desempenho_Ranking_Legenda_Grafico;
            }
        }

        /// <summary>
        /// Series, XAxis and YAxis get new instances on refresh rather than being edited, except
        /// that the series values live in _series.
        /// </summary>
        public ISeries[] Series { get; private set; }
        public List<Axis> XAxis { get; private set; }
        public List<Axis> YAxis { get; private set; }
        public bool GraficoIniciado
        {
            get;
            private set
            {
                if (field == value) return;
                field = value;
            }
        }

        private ISeries[] GetSeries()
        {
            // Theme brushes are turned into color strings for SKColor.Parse; the fill runs from
            // CorPadrao to CorPadraoLight between points (0,0) and (0,1).
            var corInicioGradiente = ((SolidColorBrush)Application.Current.TryFindResource("CorPadrao")).ToString();
            var corFimGradiente = ((SolidColorBrush)Application.Current.TryFindResource("CorPadraoLight")).ToString();

            return new ISeries[]
            {
                new RowSeries<decimal>
                {
                    // The tooltip indexes _labels by bar index and falls back to an empty string
                    // when the index is past its end.
                    Values = _series,
                    Name = "",
                    Stroke = null,
                    DataPadding = new LvcPoint(0f,0f),
                    MaxBarWidth = 100,
                    DataLabelsFormatter = (value) =>
                    {
                        // Legenda is read each time labels are drawn, and SemLegenda gives an
                        // empty label; the label color, however, is fixed when the series is
                        // built, which is why Atualiza rebuilds on a legend change.
                        return Legenda switch
                        {
                            eLegendaGrafico.Total => ElementoValor.FormatoTotal(value.Coordinate.PrimaryValue),
                            eLegendaGrafico.Percentual => (_valorTotal == 0 ? 0 : Convert.ToDecimal(value.Coordinate.PrimaryValue) / _valorTotal).ToString("P2"),
                            _ => ""
                        };
                    },
                    DataLabelsPaint = new SolidColorPaint
                    {
                        Color = GetLabelColor(ElementoValor.EstiloTotalColuna),
                        IsAntialias = true
                    },
                    DataLabelsSize = 12,
                    DataLabelsPosition = DataLabelsPosition.Top,
                    Padding = 2,
                    YToolTipLabelFormatter = (value) => _labels.Length > value.Index ? _labels[value.Index] ?? "" : "",
                    Fill = new LinearGradientPaint(
                        new[]
                        {
                            SKColor.Parse(corInicioGradiente),
                            SKColor.Parse(corFimGradiente)
                        },
                        new SKPoint(0, 0),
                        new SKPoint(0, 1))
                }
            };

            // Money styling applies only to total labels; percentages always use the Texto color.
            SKColor GetLabelColor(eEstiloTotalColuna estilo)
            {
                if (Legenda == eLegendaGrafico.Total && estilo == eEstiloTotalColuna.Dinheiro)
                {
                    return SKColor.Parse(Application.Current.FindResource("DinheiroPositivo").ToString());
                }
                else
                {
                    return SKColor.Parse(Application.Current.FindResource("Texto").ToString());
                }
            }
        }

        private static void OnPropriedadeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as GraficoControl)?.Atualiza();
        }

        /// <summary>
        /// When RankingItens is null, returns before touching anything, so the previous bars and
        /// axes stay.
        /// </summary>
        private void PreencheGrafico(string[] labels)
        {
            if (RankingItens is null) return;

            _valorTotal = RankingItens.Sum(x => Convert.ToDecimal(x.Item2));
                    
            _series.Clear();
            // Takes the first QuantidadeItensGrafico values and reverses them: 50, 30, 20 with 2
            // bars gives [30, 50], in the same order as the labels from GetLabels.
            foreach (var valor in RankingItens.Select(x => Convert.ToDecimal(x.Item2)).Take(QuantidadeItensGrafico).Reverse()) _series.Add(valor);
                    
            // The value axis is hidden, starts at zero and formats with
            // ElementoValor.FormatoTotal; its right padding of 100 widens the area beyond the
            // longest bar.
            XAxis =
            [
                new Axis
                {
                    IsInverted = false,
                    ShowSeparatorLines = false,
                    Labeler = _formatLegendaGrafico,
                    Padding = new Padding(0, 0, 100, 0),
                    MinLimit = 0,
                    LabelsPaint = new SolidColorPaint(new SKColor(255, 255, 255)),
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda")))),
                    IsVisible = false
                }
            ];

            // MinStep 1 with ForceStepToMin puts one category label on each bar instead of letting
            // the axis skip labels.
            YAxis =
            [
                new Axis
                {
                    Labels = labels,
                    TextSize = 12,
                    MinStep = 1,
                    ForceStepToMin = true,
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                        IsAntialias = true
                    },
                    ShowSeparatorLines = false
                }
            ];
        }
        
        private void Atualiza()
        {
            // Names are cut to 20 characters and go through the same Take and Reverse as the
            // values, so label i belongs to _series[i].
            string[] GetLabels()
            {
                return RankingItens is null ?
                                [] :
                                RankingItens.Select(x => x.Item1.Nome.Truncate(20)).Take(QuantidadeItensGrafico).Reverse().ToArray();
            }

            _labels = GetLabels();

            // The rebuild happens only on a new element instance or a new legend; changes to the
            // data or the item count reuse the existing series.
            if (!ReferenceEquals(_elementoValorAnterior, ElementoValor) || _legendaAnterior != Legenda)
            {
                _formatLegendaGrafico = ElementoValor.FormatoTotal;
                Series = GetSeries();
                _elementoValorAnterior = ElementoValor;
                _legendaAnterior = Legenda;
            }

            PreencheGrafico(_labels);
            
            // From the first completed refresh on, Legenda and QuantidadeItensGrafico changes
            // redraw and save.
            GraficoIniciado = true;
        }

        /// <summary>
        /// A new list of the item-count choices (5, 10, 15, 20) is built on every read of TopItens.
        /// </summary>
        private static List<TopItem> GetTopItens()
        {
            return
            [
                new TopItem { Quantidade = 5, Texto = "5 maiores" },
                new TopItem { Quantidade = 10, Texto = "10 maiores" },
                new TopItem { Quantidade = 15, Texto = "15 maiores" },
                new TopItem { Quantidade = 20, Texto = "20 maiores" }
            ];
        }

        private static List<LegendaGrafico> GetLegendasGrafico()
        {
            return
            [
                new LegendaGrafico { Legenda = eLegendaGrafico.Total, Texto = "Total" },
                new LegendaGrafico { Legenda = eLegendaGrafico.Percentual, Texto = "Percentual" },
                new LegendaGrafico { Legenda = eLegendaGrafico.SemLegenda, Texto = "Sem legenda" }
            ];
        }

        /// <summary>
        /// Both chart settings are written together and saved, whichever one changed.
        /// </summary>
        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();
            preferencias.Desempenho_Ranking_Quantidade_Itens_Grafico = QuantidadeItensGrafico;
            preferencias.Desempenho_Ranking_Legenda_Grafico = Legenda;
            preferencias.Salvar();
        }
    }
}
