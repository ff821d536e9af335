/*
 * Lets the user pick a whole year inside the allowed period and reports it as a date range. When
 * PeriodoPermitido changes, the year list is rebuilt newest first, and the year last chosen is
 * marked as selected. Checking a year radio clamps 1 January to 31 December of that year into the
 * allowed period. It then raises DataSelecionadaAlterada with callbacks for stepping to the
 * previous and next year. Those callbacks move _anoSelecionado and rebuild Anos, so the list
 * follows the stepping. Anos is always replaced with a new list rather than changed in place.
 */
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.CalendarMenu3
{
  /// <summary>
  /// Lógica interna para PainelAno.xaml
  /// </summary>
  public partial class PainelAno : UserControl, INotifyPropertyChanged
  {
    /// <summary>
    /// Year last chosen, by a radio or by a stepping callback; it stays 0 until then, so no AnoItem
    /// is marked selected.
    /// </summary>
    int _anoSelecionado = 0;

    public static readonly DependencyProperty RadioGroupNameProperty =
      DependencyProperty.Register(nameof(RadioGroupName), typeof(string), typeof(PainelAno), new PropertyMetadata(string.Empty));

    public string RadioGroupName
    {
      get { return (string)GetValue(RadioGroupNameProperty); }
      set { SetValue(RadioGroupNameProperty, value); }
    }

    public static readonly DependencyProperty PeriodoPermitidoProperty =
      DependencyProperty.Register(nameof(PeriodoPermitido), typeof(Cyreren.Helpers.Datas.Periodo), typeof(PainelAno), new PropertyMetadata(null, OnPeriodoPermitidoAlterado));

    public Cyreren.Helpers.Datas.Periodo PeriodoPermitido
    {
      get { return (Cyreren.Helpers.Datas.Periodo)GetValue(PeriodoPermitidoProperty); }
      set { SetValue(PeriodoPermitidoProperty, value); }
    }

    public List<AnoItem> Anos { get; set; } = new List<AnoItem>();


    public PainelAno()
    {
      InitializeComponent();
    }

    private static void OnPeriodoPermitidoAlterado(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
      if (dependencyObject is not PainelAno elemento)
        return;

      elemento.CarregaListaAnos();
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {

    }

    public void CarregaListaAnos()
    {
      if (PeriodoPermitido is null)
        return;

      var anosLocal = new List<AnoItem>();
      // Years run from Inicial's year to Final's year inclusive, in descending order; e.g. Inicial
      // 2021-03-10 and Final 2023-06-01 give a count of 2023-2021+1=3, so the list is 2023, 2022,
      // 2021. Final's year must not be before Inicial's year, or the count is negative and
      // Enumerable.Range throws.
      var anos = Enumerable.Range(PeriodoPermitido.Inicial.Year, PeriodoPermitido.Final.Year - PeriodoPermitido.Inicial.Year + 1).OrderByDescending(ano => ano).Select(ano => new AnoItem() { Numero = ano, Selecionado = _anoSelecionado == ano });
      anosLocal.AddRange(anos);
      Anos = new List<AnoItem>(anosLocal);
    }

    public event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler<DataAlteradaEventArgs>? DataSelecionadaAlterada;

    private void RadioButtonAno_Checked(object sender, RoutedEventArgs e)
    {
      if (PeriodoPermitido is null)
      {
        return;
      }

      if (sender is not RadioButton)
      {
        return;
      }

      // The radio's Tag must hold a boxed int year; any other value makes this cast throw.
      int ano = (int)((RadioButton)sender).Tag;

      _anoSelecionado = ano;

      DateOnly dataInicial = new DateOnly(ano, 1, 1);
      // 31 December is found as the next 1 January minus one day.
      DateOnly dataFinal = new DateOnly(ano + 1, 1, 1).AddDays(-1);

      // Clamps the year to the allowed period; e.g. year 2021 with Inicial 2021-03-10 starts at
      // 2021-03-10 instead of 2021-01-01.
      DateOnly dataInicialRetorno = dataInicial < PeriodoPermitido.Inicial ? PeriodoPermitido.Inicial : dataInicial;
      DateOnly dataFinalRetorno = dataFinal > PeriodoPermitido.Final ? PeriodoPermitido.Final : dataFinal;

      DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(ano.ToString(), dataInicialRetorno, dataFinalRetorno,
        (DateOnly dataInicial, DateOnly dataFinal) =>
        {
          // The previous year is derived from the current start date's year. Only the start is
          // clamped here. PainelDatas.DataAnterior clamps both ends afterwards.
          var ano = dataInicial.Year - 1;

          var dataResultadoInicialAnterior = new DateTime(ano, 1, 1).ToDateOnly();
          var dataResultadoInicial = dataResultadoInicialAnterior > PeriodoPermitido.Inicial ? dataResultadoInicialAnterior : PeriodoPermitido.Inicial;
          var dataResultadoFinal = new DateOnly(ano + 1, 1, 1).AddDays(-1);

          _anoSelecionado = ano;
          CarregaListaAnos();

          return new RetornoMudancaData(dataResultadoInicial, dataResultadoFinal, ano.ToString());
        },
        (DateOnly dataInicial, DateOnly dataFinal) =>
        {
          // The next year is built without clamping; PainelDatas.ProximaData clamps the result
          // against the allowed period.
          var ano = dataInicial.Year + 1;

          var dataResultadoInicial = new DateOnly(ano, 1, 1);
          var dataResultadoFinal = new DateOnly(ano + 1, 1, 1).AddDays(-1);

          _anoSelecionado = ano;
          CarregaListaAnos();

          return new RetornoMudancaData(dataResultadoInicial, dataResultadoFinal, ano.ToString());
        }));
    }
  }
}
