using LiveChartsCore;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel;
using LiveChartsCore.Measure;
using LiveChartsCore.Painting;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing.Geometries;
using LiveChartsCore.SkiaSharpView.Painting;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace ValraRen.Views.Modulos.Acompanhamento
{
    /// <summary>
    /// Serviços que determinam algumas configurações em comum nos gráficos para WPF
    /// </summary>
    public static class ChartServices
    {
        /// <summary>
        /// Método que cria o eixo X em um gráfico do tipo Ranking
        /// </summary>
        /// <param name="formatLabel">Formatação da label da legenda</param>
        /// <returns>Um objeto do tipo Axis, que será inserido no gráfico WPF do tipo ranking</returns>
        public static List<Axis> GetRankingXAxis(Func<double, string> formatLabel) =>
                new()
                {
                    new Axis
                    {
                        // Not inverted, so MinLimit 0 pins the bar origin at the left edge and
                        // negative values are cut off.
                        IsInverted = false,
                        ShowSeparatorLines = true,
                        Labeler = formatLabel,
                        TextSize = 11,
                        MinLimit = 0,
                        LabelsPaint = new SolidColorPaint
                        {
                            Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                            FontFamily = Application.Current.FindResource("DemiBold") + "",
                            IsAntialias = true
                        },
                        SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))), 1),
                        IsVisible = true
                    }
                };

        /// <summary>
        /// Métodos que recebe uma lista de valores para serem inseridos no eixo Y em um gráfico do tipo Ranking
        /// </summary>
        /// <param name="labels">Lista de valores a serem exibidos no eixo Y</param>
        /// <returns>Um objeto do tipo Axis, que será inserido no gráfico WPF do tipo ranking</returns>
        public static List<Axis> GetRankingYAxis(IList<string> labels) =>
                new()
                {
                    new Axis
                    {
                        // Labels map to rows by index, so this list must match the series values
                        // in count and order.
                        Labels = labels,
                        TextSize = 11,
                        LabelsPaint = new SolidColorPaint
                        {
                            Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                            FontFamily = Application.Current.FindResource("Bold") + "",
                            IsAntialias = true
                        },
                        ShowSeparatorLines = false
                     },
                };

        /// <summary>
        /// Método que recebe os valores de um ObservableCollection para criar um objeto do tipo RowSeries para ser inserido em um gráfico do tipo wpf Ranking sem paint
        /// </summary>
        /// <param name="valores">Uma lista Observale com valores utilizados na formação deste Ranking</param>
        /// <returns>Um objeto do tipo RowSeries, que será inserido no gráfico WPF do tipo ranking</returns>
        public static ISeries[] GetRankingSeries<T>(string nomeElemento, ObservableCollection<T> valores, Func<ChartPoint, string> dataLabelFormatter, Func<ChartPoint, string> tooltipFormatter) =>
            GetRankingSeries<T>(nomeElemento, valores, dataLabelFormatter, tooltipFormatter, null);


        /// <summary>
        /// Método que recebe os valores de um ObservableCollection para criar um objeto do tipo RowSeries para ser inserido em um gráfico do tipo wpf Ranking, podendo haver um paint para mostrar cores da barra
        /// </summary>
        /// <param name="valores">Uma lista Observale com valores utilizados na formação deste Ranking</param>
        /// <param name="fill">Paint que serão aplicados nas Barras do Gráfico RowSeries</param>
        /// <returns>Um objeto do tipo RowSeries, que será inserido no gráfico WPF do tipo ranking</returns>
        public static ISeries[] GetRankingSeries<T>(string nomeElemento, ObservableCollection<T> valores, Func<ChartPoint, string> dataLabelFormatter, Func<ChartPoint, string> tooltipFormatter, Paint fill)
        {
            // Theme resources are looked up on every call, so Application.Current must exist and
            // each key must parse as an SKColor, or the call throws.
            SolidColorPaint dataLabelsPaint = new(SKColor.Parse(Convert.ToString(Application.Current.FindResource("CorDinheiro"))));

            // A null fill falls back to the theme's default colour, which is why the overload
            // without a paint passes null.
            Paint fillSeries = fill ?? new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("CorPadrao"))));

            // A single RowSeries is built. Values keeps the caller's ObservableCollection
            // reference, so later adds or removes redraw the bars.
            return new ISeries[]
            {
                new RowSeries<T>
                {
                    // The Y axis labels do not follow changes to this collection, so they must be
                    // rebuilt when items are reordered.
                    Values = valores,
                    Name = nomeElemento,
                    Stroke = null,
                    DataLabelsFormatter = dataLabelFormatter,
                    DataLabelsPaint = dataLabelsPaint,
                    DataLabelsSize = 11,
                    DataLabelsPosition = DataLabelsPosition.Middle,
                    YToolTipLabelFormatter = tooltipFormatter,
                    Fill = fillSeries
                }
            };
        }
    }
}
