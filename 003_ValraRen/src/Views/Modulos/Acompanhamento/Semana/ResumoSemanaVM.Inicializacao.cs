/*
 * Builds the weekly sales summary view model: the constructor stores the database, loads
 * permissions, lists the selectable weeks, builds the chart axes from application resources and
 * picks the initial week. LoadData must be called afterwards; it applies the saved comparison type
 * and only then loads the selected week against the previous one. Chart series read from
 * observable collections, so refilling those collections redraws the charts. Property setters
 * raise PropertyChanged so bound views refresh.
 */
using ValraRen.Views.Modulos.Acompanhamento.Semana;
using Cyreren.Helpers.Extensions;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using LiveChartsCore;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Services;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System;
using ValraRen.VirtualDatabase.Services;
using TipoComparacao = ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    public partial class ResumoSemanaVM : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// When called from a property setter with no argument, CallerMemberName supplies that
        /// property's name.
        /// </summary>
        protected void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string? propertyName = null) =>
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

        /// <summary>
        /// Prefixes "R$ " and formats with two decimals, using the current culture's digit
        /// grouping.
        /// </summary>
        private Func<double, string> _labelsFormatter = valor => String.Format("R$ {0:N2}", valor);

        private bool _anaVenAno = true;

        public ResumoSemanaVM(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;

            CarregaPermissoes();

            // The week list is filled before Semana is chosen from the latest sales week.
            Semanas = GetSemanas(virtualDatabase);

            XAxesVendasSemana = new List<Axis>
            {
                new Axis
                {
                    // Seven fixed labels, Monday first, one per column of the weekly sales chart.
                    Labels = new[] { "Segunda", "Terça", "Quarta", "Quinta", "Sexta", "Sábado", "Domingo" },
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SkiaSharp.SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))!),
                        FontFamily = Application.Current.FindResource("Bold").ToString()
                    },
                    TextSize = 11,
                }
            };

            YAxesVendasSemana = new List<Axis>
            {
                new Axis
                {
                    // "C" formats axis values as currency in the current culture.
                    Labeler = valor => valor.ToString("C"),
                    TextSize = 11,
                    SeparatorsPaint = new SolidColorPaint(SkiaSharp.SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))!)) 
                }
            };

            Semana = GetUltimaSemanaVendas();
        }

        public async Task LoadData()
        {
            // The comparison type is applied before the load so the week is compared the way the
            // user last saved.
            SelecionaTipoComparacaoInicial();

            if (Semana != null)
            {
                await LoadSemanaAsync(Semana, SemanaAnterior);
            }
        }

        private static IEnumerable<Cyreren.Helpers.Datas.Semana> GetSemanas(Database database)
        {
            // Only weeks inside the database's permitted period are offered, sorted in descending
            // order by the week type's own comparison.
            return Cyreren.Helpers.Datas.Semana.GetSemanas(database.PeriodoPermitido.Inicial, database.PeriodoPermitido.Final).OrderByDescending(semana => semana);
        }

        private string GetDescricaoSemana(Periodo semana)
        {
            if (semana is null)
            {
                // A null week yields an empty label instead of throwing.
                return "";
            }

            DateOnly hoje = DateTime.Today.ToDateOnly();
            DateOnly inicioSemanaAtual = Cyreren.Helpers.Datas.Semana.GetSemana(hoje).Inicial;

            if (semana.Inicial == inicioSemanaAtual)
            {
                return "Semana atual";
            }
            else if (semana.Inicial < inicioSemanaAtual && semana.Inicial > inicioSemanaAtual.AddDays(-8))
            {
                return "Semana passada";
            }
            else
            {
                // Else branch: the gap in whole weeks since the current week's start.
                TimeSpan timeSpan = inicioSemanaAtual.Subtract(semana.Inicial);
                // Integer division truncates: a week starting 21 days earlier gives 3 and "Há 3
                // semanas"; 15 days earlier gives 2.
                int semanasAtrasadas = Convert.ToInt32(timeSpan.Days / 7);

                return $"Há {semanasAtrasadas} semanas";
            }
        }

        private string GetDescricaoDiasSemanaSimplificado(Periodo semana)
        {
            // Strips the "-feira" suffix and lowercases, so text containing "Segunda-feira"
            // becomes "segunda".
            return GetDescricao(semana).Replace("-feira", "").ToLower();
        }

        #region LiveChart Property/Fields 
        /// <summary>
        /// These collections are handed to chart series as their values; changing their contents
        /// updates the charts without rebuilding the series.
        /// </summary>
        private ObservableCollection<decimal> _seriesVendasSemana = new ObservableCollection<decimal>();

        private ObservableCollection<decimal> _seriesVendasSemanaAnterior = new ObservableCollection<decimal>();

        private ObservableCollection<decimal> _seriesVendasSemanaMediaAno = new ObservableCollection<decimal>();


        private ObservableCollection<decimal> _seriesVendasUltimasSemanas = new ObservableCollection<decimal>();

        private ObservableCollection<decimal> _seriesRankingProdutos = new ObservableCollection<decimal>();

        private ObservableCollection<decimal> _seriesRepresentantesValores = new ObservableCollection<decimal>();

        private ObservableCollection<int> _seriesRepresentantesAtendimentos = new ObservableCollection<int>();

        private ObservableCollection<decimal> _seriesMaioresClientes = new ObservableCollection<decimal>();
        #endregion

        private readonly ObservableCollection<TipoComparacaoSemanaItem> _tiposComparacoes = new ObservableCollection<TipoComparacaoSemanaItem>(GetTiposComparacoes());

        private ISeries[] GetSeriesVendasUltimasSemanas()
        {
            SkiaSharp.SKColor corPadrao = SkiaSharp.SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString()!);

            ISeries[] series = [
                new ColumnSeries<decimal>()
                {
                    // The single series reads _seriesVendasUltimasSemanas directly, so this method
                    // only builds the series once and the data is changed through that collection.
                    Name = "Valor",
                    Values = _seriesVendasUltimasSemanas,
                    Fill = new SolidColorPaint(corPadrao, 1f),
                    ZIndex = 2,

                    YToolTipLabelFormatter = value => value.Coordinate.PrimaryValue.ToString("C"),
                    DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C")
                }
            ];

            return series;
        }

        private IEnumerable<ItemRanking> _maisVendidosSemana = [];

        public IEnumerable<ItemRanking> MaisVendidosSemana
        {
            get => _maisVendidosSemana;
            set
            {
                // Skips notification when the new value equals the current one, avoiding redundant
                // view refreshes.
                if (Equals(_maisVendidosSemana, value))
                {
                    return;
                }

                _maisVendidosSemana = value;
                OnPropertyChanged(nameof(MaisVendidosSemana));
            }
        }
        
        private void SelecionaTipoComparacaoInicial()
        {
            IPreferencias preferencias = ValraRen.Services.Preferencias.GetPreferencias();

            // Matches the comparison type stored in the user's preferences for this summary.
            TipoComparacaoSemanaItem? tipoComparacaoSemanaInicial = TiposComparacoes.FirstOrDefault(x => x.TipoComparacao == preferencias.ResumoSemana_TipoComparacao);

            // Falls back to the first available option when the saved preference has no match;
            // First throws if TiposComparacoes is empty.
            TipoComparacaoSemana = tipoComparacaoSemanaInicial ?? TiposComparacoes.First();
        }
    }
}
