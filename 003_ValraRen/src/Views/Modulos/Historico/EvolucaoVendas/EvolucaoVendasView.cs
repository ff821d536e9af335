using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using SkiaSharp;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    public partial class EvolucaoVendasView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        // ==================== MÉTODOS PRIVADOS ====================

        private List<EvolucaoItemComAno> CalcularPeriodosCompletos(
            List<EvolucaoItemComAno> evolucao)
        {
            // Filtrar períodos completos
            var primeiroItem = evolucao
                .FirstOrDefault(x => Convert.ToDouble(x.Valor) != 0);

            if (primeiroItem == null)
                return new List<EvolucaoItemComAno>();

            var primeiroPeriodo = primeiroItem.Periodo;

            return evolucao
                .Where(x => x.Periodo.EhPeriodoCompleto())
                .Where(x => x.Periodo.Inicial >= primeiroPeriodo.Inicial)
                .ToList();
        }

        private double CalcularMedia(List<EvolucaoItemComAno> periodosCompletos)
        {
            // Média dos valores dos períodos completos
            if (ElementoValor.CategoriaElemento is eCategoriaElemento.Percentual
                or eCategoriaElemento.Media
                or eCategoriaElemento.Indice)
                return 0;

            if (!periodosCompletos.Any())
                return 0;

            return periodosCompletos.Select(x => Convert.ToDouble(x.Valor)).Average(x => x);
        }

        private decimal CalcularVariacao(List<EvolucaoItemComAno> periodosCompletos)
        {
            // Média da diferença entre o valor e o valor anterior, sem o primeiro período
            if (!ElementoValor.PermiteHistorico)
                return 0;

            if (periodosCompletos == null || periodosCompletos.Count <= 1)
                return 0;

            return periodosCompletos.Skip(1).Select(x => Convert.ToDecimal(x.Valor) - Convert.ToDecimal(x.ValorAnterior)).Average(x => x);
        }

        private float CalcularPerVariacao(List<EvolucaoItemComAno> periodosCompletos)
        {
            // Média da evolução percentual, sem o primeiro período
            if (!ElementoValor.PermiteHistorico)
                return 0;

            if (periodosCompletos == null || periodosCompletos.Count <= 1)
                return 0;

            return periodosCompletos.Skip(1).Select(x => Convert.ToSingle(x.Evolucao)).Average(x => x);
        }

        private void ConfigurarEixos(IList<PeriodoCalendario> periodos)
        {
            XAxes =
            [
                new Axis
                {
                    Labels = periodos.Select(x => x.ToShortString()).ToArray(),
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))),
                        FontFamily = FindResource("DemiBold").ToString(),
                        IsAntialias = true
                    },
                    TextSize = 11,
                    LabelsRotation = -15,
                    Padding = new LiveChartsCore.Drawing.Padding(0, 10, 0, 0),
                    NamePadding = new LiveChartsCore.Drawing.Padding(0, 10, 0, 0)
                }
            ];

            YAxes =
            [
                new Axis
                {
                    Labeler = ElementoFactory.GetElemento(TipoValor, VirtualDatabase).FormatoTotal,
                    TextSize = 11,
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda")))),
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))),
                        FontFamily = FindResource("DemiBold").ToString(),
                        IsAntialias = true
                    }
                }
            ];
        }

        private async Task ConfigurarSeriesAsync(IList<PeriodoCalendario> periodos)
        {
            var formatter = ElementoFactory.GetElemento(TipoValor, VirtualDatabase).FormatoTotal;

            var series = new List<ISeries>();
            series.Add(CriarSerieEvolucao(formatter));

            var seriePrevisao = await CriarSeriePrevisaoAsync();
            if (seriePrevisao != null)
                series.Add(seriePrevisao);

            Series = series;
        }

        #region " Methods "

        [DebuggerNonUserCode()]
        [GeneratedCode("PropertyChanged.Fody", "4.1.0.0")]
        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, eventArgs);
        }

#endregion
    }
}
