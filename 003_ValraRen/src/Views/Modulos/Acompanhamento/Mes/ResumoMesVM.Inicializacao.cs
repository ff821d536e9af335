using ClosedXML.Excel;
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel;
using LiveChartsCore.Kernel.Events;
using LiveChartsCore.Kernel.Sketches;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing.Geometries;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using LiveChartsCore.SkiaSharpView.VisualElements;
using Newtonsoft.Json.Linq;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using ValraRen.Views.Pagina;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using Serilog;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using ValraRen.Views.Controls.PopupSelecao;
using static ValraRen.Views.Modulos.Acompanhamento.Mes.ResumoMesView;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes
{
  public partial class ResumoMesVM : INotifyPropertyChanged
  {
    protected void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string? propertyName = null) =>
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

    #region Controles

    private CancellationTokenSource _cts = new();

    private List<VirtualDatabase.DataModel.Venda> _vendasDoMes = [];

    private Func<double, string> _tooltipYFormatter = valor => string.Format("R$ {0:N2}", valor);


    private bool _atualizarGrafico = true;

    private readonly ObservableCollection<TipoComparacaoMesItem> _tiposComparacoes = new(GetTiposComparacoes());

    private readonly ObservableCollection<decimal> _seriesVendasUltimosMeses = [];

    private readonly ObservableCollection<decimal> _seriesMediaMensal = [];

    /// <summary>
    /// The values are nullable so that months without a forecast can have no column drawn.
    /// </summary>
    private readonly ObservableCollection<decimal?> _seriesPrevisao = [];

    #endregion

    #region Construtor

    public ResumoMesVM(VirtualDatabase.DataModel.Database virtualDatabase)
    {
      _virtualDatabase = virtualDatabase;

      // The series are created before any data loads. They start out bound to empty collections
      // that LoadData fills later.
      SeriesVendasUltimosMeses = GetSeriesVendasUltimosMeses();

      CarregaPermissoes();

      YVendasUltimosMeses =
      [
        new Axis
        {
           // Formata o valor das vendas no eixo Y
           Labeler = valor => valor.ToString("C"),
          TextSize = 11,
          SeparatorsPaint = new SolidColorPaint(SKColor.Parse(System.Convert.ToString(Application.Current.FindResource("Borda"))))
        }
      ];

      // Inicializa com o último mês de vendas
      Mes = GetUltimoMesVendas();
    }

    #endregion



    #region Métodos Públicos

    /// <summary>
    /// Método chamado de forma assíncrona para carregar os dados da tela
    /// </summary>
    public async Task LoadData()
    {
      // Atualiza o Combo de tipo de comparação
      SelecionaTipoComparacaoInicial();


      // Carrega os dados do mês selecionado
      await LoadMesAsync(Mes, MesAnterior);

      // This is set only after the selected month has finished loading. If loading throws, the
      // screen never counts as loaded.
      TelaCarregada = true;
    }


    #endregion

    #region Métodos Privados

    /// <summary>
    /// Retorna uma string para descrever o período de até dois meses composto por um período já gerado
    /// </summary>
    /// <param name="mes">Período com o mês ou os dois meses somado para descrever</param>
    /// <param name="incluiAno">Verdadeiro caso o ano deva ser incluido</param>
    /// <returns></returns>
    private static string GetDescricaoDiasMes(Periodo mes, bool incluiAno = false)
    {
      // With no period there is nothing to describe, so an empty text is returned.
      if (mes is null)
      {
        return "";
      }

      string mesDescricao = Cyreren.Helpers.Datas.Mes.GetShortDescription((Cyreren.Helpers.Datas.Mes.eMes)mes.Inicial.Month).ToLower();

      string anoDescricao = incluiAno ? $", {mes.Inicial.Year}" : "";

      // A period of a single day is written without a range, for example "5 jan". A longer period
      // becomes "1 - 15 jan". Only the start date's month is shown, even when the end date falls
      // in a later month.
      if (mes.Inicial == mes.Final)
      {
        return $"{mes.Inicial.Day} {mesDescricao}{anoDescricao}";
      }

      return $"{mes.Inicial.Day} - {mes.Final.Day} {mesDescricao}{anoDescricao}";
    }


    /// <summary>
    /// Retorna uma array de Séries contendo as informações referente ao gráfico de colunas de Vendas dos últimos meses
    /// </summary>
    /// <returns></returns>
    private ISeries[] GetSeriesVendasUltimosMeses()
    {
      float strokeThickness = 2;

      // Dash and gap are both three times the stroke width, so the pattern scales with the
      // thickness. With a width of 2, that gives 6 pixels drawn and 6 pixels skipped.
      DashEffect effect = new DashEffect([3 * strokeThickness, 3 * strokeThickness], 0);

      // The series reads the backing collections directly. Later changes to these collections
      // update the chart without rebuilding the series array.
      var valorColumnSeries = new ColumnSeries<decimal>
      {
        Name = "Valor",
        Values = _seriesVendasUltimosMeses,
        Fill = new SolidColorPaint(SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString()), 1f),
        ZIndex = 2,
        Padding = 5,
        MaxBarWidth = 400,
        IgnoresBarPosition = true,
        YToolTipLabelFormatter = (value) => "Valor",
        DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C")
      };

      // These handlers are attached once, when the series is built. They keep this view model
      // reachable for as long as the series lives.
      valorColumnSeries.DataPointerDown += ValorColumnSeries_DataPointerDown;

      valorColumnSeries.PointCreated += ValorColumnSeries_PointCreated;

      return
      [
        valorColumnSeries,

        new LineSeries<decimal>
        {
          Name = "Média dos últimos 12 meses",
          Values = _seriesMediaMensal,

          Stroke = new SolidColorPaint() { Color = SKColor.Parse("#CCFF667C"), StrokeCap = SKStrokeCap.Round, StrokeThickness = strokeThickness, PathEffect = effect },
          GeometryStroke = null,  // Remove os pontos de marcador da linha só deixando apenas ela mesma
          GeometrySize = 0,       // Remove o tamanho dos marcadores da linha
          GeometryFill = null,

          Fill = null,
          ZIndex = 2,
          DataPadding = new LvcPoint(0, 0),
          YToolTipLabelFormatter = value => "Média mensal",
          DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C"), // Formata o valor da media mensal igual do valor
        },

        new StackedColumnSeries<decimal?>
        {
          Name = "Previsão",
          Values = _seriesPrevisao,

          // Borda visível tracejada, sem fill — comunica que é uma estimativa ainda não concretizada
          Stroke = new SolidColorPaint() { Color = SKColor.Parse("#CC15CB9A"),StrokeCap = SKStrokeCap.Round, StrokeThickness = strokeThickness, PathEffect = effect },
          Fill = null,

          ZIndex = 2,
          Padding = 5,
          MaxBarWidth = 400,
          IgnoresBarPosition = true,
          YToolTipLabelFormatter = value => "Previsão",
          DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C")
        }
      ];
    }

    /// <summary>
    /// Evento da série de valor das vendas dos últimos meses da tela de Resumo do mês
    /// Usado para colorir as colunas do gráfico de vendas de acordo com o mês
    /// </summary>
    /// <param name="obj"></param>
    private void ValorColumnSeries_PointCreated(LiveChartsCore.Kernel.ChartPoint<decimal, RoundedRectangleGeometry, LabelGeometry> obj)
    {
      // The geometry may not exist yet when the point is created, so there is nothing to paint.
      if (obj.Visual is null)
      {
        return;
      }

      obj.Visual.Fill = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource(
        obj.Index == _seriesVendasUltimosMeses.Count - 1 ? "CorPadrao" : "CorPadraoLight"))));
    }

    /// <summary>
    /// Evento ao clicar na série de valor de vendas dos últimos meses, aqui configura o clique para ir para a tela de Evolução de Vendas
    /// </summary>
    /// <param name="chart"></param>
    /// <param name="points"></param>
    private void ValorColumnSeries_DataPointerDown(IChartView chart, IEnumerable<ChartPoint<decimal, RoundedRectangleGeometry, LabelGeometry>> points)
    {
      try
      {
        // A click that hits no point, or comes before a month is selected, opens nothing.
        if (points.Any() == false || Mes is null || _seriesVendasUltimosMeses is null)
        {
          return;
        }

        // Busca o índice do mês clicado
        int index = Convert.ToInt32(points.First().Coordinate.SecondaryValue);

        // The clicked column's X value is taken as the position in UltimosMeses, so the chart
        // points must stay in the same order as that list; an index outside it is ignored instead
        // of throwing.
        if (index < 0 || index >= UltimosMeses.Count)
        {
          return;
        }

        Periodo mes = UltimosMeses[index];

        // Configurações para ir para para a tela de Evolução de Vendas
        var config = new ConfiguracoesEvolucaoVendas(eTipoSelecao.Dia, eTipoSelecao.Valor);

        // The filters are copied with ToList so the new tab keeps the filters as they are now,
        // even if this screen's filters change later.
        var page = new PaginaView(Model.eModulo.EvolucaoDeVendas, config, _virtualDatabase.Filtros.ToList(), mes);

        AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(page));
      }
      catch (Exception ex)
      {
        // Any failure while opening the tab is only logged, so a click never brings down the chart
        // event.
        Log.Error(ex, "[Resumo do mês]: Erro ao clicar no gráfico");
      }
    }

    /// <summary>
    /// Verifica as permissões
    /// </summary>
    private void CarregaPermissoes()
    {
      ValorVisivel = _virtualDatabase.PossuiValor;
    }

    #endregion
  }
}
