/*
 * Coordinates the date sub-panels and keeps one current date range plus the previous/next
 * callbacks that go with it. Every sub-panel event passes through DataAlterada, which stores the
 * range and the event's callbacks and then re-raises DataSelecionadaAlterada. DataAnterior and
 * ProximaData call the stored callbacks with the current range, clamp the result into
 * PeriodoPermitido, and send it back through DataAlterada. This keeps the same callbacks for the
 * next step. SetData and SelecionaTodoOPeriodo set a range directly instead of going through a
 * sub-panel.
 */
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Helpers.Extensions;

namespace ValraRen.Views.Controls.CalendarMenu3
{
  /// <summary>
  /// Lógica interna para PainelDatas.xaml
  /// </summary>
  public partial class PainelDatas : UserControl, INotifyPropertyChanged
  {
    public static readonly DependencyProperty AbaSelecionadaProperty =
      DependencyProperty.Register(nameof(AbaSelecionada), typeof(EAbaSelecionada), typeof(PainelDatas), new PropertyMetadata(default(EAbaSelecionada)));

    public EAbaSelecionada AbaSelecionada
    {
      get { return (EAbaSelecionada)GetValue(AbaSelecionadaProperty); }
      set { SetValue(AbaSelecionadaProperty, value); }
    }

    public static readonly DependencyProperty RadioGroupNameProperty =
      DependencyProperty.Register(nameof(RadioGroupName), typeof(string), typeof(PainelDatas), new PropertyMetadata(null));

    public string RadioGroupName
    {
      get { return (string)GetValue(RadioGroupNameProperty); }
      set { SetValue(RadioGroupNameProperty, value); }
    }

    public static readonly DependencyProperty TabGroupNameProperty =
      DependencyProperty.Register(nameof(TabGroupName), typeof(string), typeof(PainelDatas), new PropertyMetadata(null));

    public string TabGroupName
    {
      get { return (string)GetValue(TabGroupNameProperty); }
      set { SetValue(TabGroupNameProperty, value); }
    }

    public static readonly DependencyProperty PeriodoPermitidoProperty =
      DependencyProperty.Register(nameof(PeriodoPermitido), typeof(Cyreren.Helpers.Datas.Periodo), typeof(PainelDatas), new PropertyMetadata(null));

    public Cyreren.Helpers.Datas.Periodo PeriodoPermitido
    {
      get { return (Cyreren.Helpers.Datas.Periodo)GetValue(PeriodoPermitidoProperty); }
      set { SetValue(PeriodoPermitidoProperty, value); }
    }

    /// <summary>
    /// Defaults to DateOnly's default value (0001-01-01) until a range is selected.
    /// </summary>
    public static readonly DependencyProperty DataInicialSelecionadaProperty =
      DependencyProperty.Register(nameof(DataInicialSelecionada), typeof(DateOnly), typeof(PainelDatas), new PropertyMetadata(new DateOnly()));

    public DateOnly DataInicialSelecionada
    {
      get { return (DateOnly)GetValue(DataInicialSelecionadaProperty); }
      set { SetValue(DataInicialSelecionadaProperty, value); }
    }

    public static readonly DependencyProperty DataFinalSelecionadaProperty =
      DependencyProperty.Register(nameof(DataFinalSelecionada), typeof(DateOnly), typeof(PainelDatas), new PropertyMetadata(new DateOnly()));

    public DateOnly DataFinalSelecionada
    {
      get { return (DateOnly)GetValue(DataFinalSelecionadaProperty); }
      set { SetValue(DataFinalSelecionadaProperty, value); }
    }

    /// <summary>
    /// Given the current start and end, returns the range before it. Set by DataAlterada or SetData
    /// from the event args of the latest selection.
    /// </summary>
    public static readonly DependencyProperty GetDataAnteriorProperty =
      DependencyProperty.Register(nameof(GetDataAnterior), typeof(Func<DateOnly, DateOnly, RetornoMudancaData>), typeof(PainelDatas), new PropertyMetadata(null));

    public Func<DateOnly, DateOnly, RetornoMudancaData> GetDataAnterior
    {
      get { return (Func<DateOnly, DateOnly, RetornoMudancaData>)GetValue(GetDataAnteriorProperty); }
      set { SetValue(GetDataAnteriorProperty, value); }
    }

    public static readonly DependencyProperty GetProximaDataProperty =
      DependencyProperty.Register(nameof(GetProximaData), typeof(Func<DateOnly, DateOnly, RetornoMudancaData>), typeof(PainelDatas), new PropertyMetadata(null));

    public Func<DateOnly, DateOnly, RetornoMudancaData> GetProximaData
    {
      get { return (Func<DateOnly, DateOnly, RetornoMudancaData>)GetValue(GetProximaDataProperty); }
      set { SetValue(GetProximaDataProperty, value); }
    }

    public PainelDatas()
    {
      InitializeComponent();
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
      // Gives each instance a fresh GUID-based name each time Loaded fires, so the name is not
      // shared with other instances.
      TabGroupName = Guid.NewGuid().ToString();
    }

    public event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler<DataAlteradaEventArgs>? DataSelecionadaAlterada;

    /// <summary>
    /// Stores the range first and then the callbacks, so DataAnterior and ProximaData step with the
    /// rules of whichever panel raised this event last. The original sender is passed on to
    /// listeners.
    /// </summary>
    private void DataAlterada(object sender, DataAlteradaEventArgs e)
    {
      DataInicialSelecionada = e.DataInicial;
      DataFinalSelecionada = e.DataFinal;

      GetDataAnterior = e.GetDataAnterior;
      GetProximaData = e.GetProximaData;

      DataSelecionadaAlterada?.Invoke(sender, e);
    }

    /// <summary>
    /// Clears the preset radios first, because an explicit range no longer matches any of them. The
    /// three-argument DataAlteradaEventArgs constructor labels the range with GetRangeString. The
    /// callbacks it provides are stored for later stepping.
    /// </summary>
    public void SetData(DateOnly dataInicial, DateOnly dataFinal)
    {
      DesmarcaRadios();

      DataInicialSelecionada = dataInicial;
      DataFinalSelecionada = dataFinal;

      DataAlteradaEventArgs eventArgs = new DataAlteradaEventArgs(DateTimeHelpers.GetRangeString(dataInicial,dataFinal), dataInicial, dataFinal);

      GetDataAnterior = eventArgs.GetDataAnterior;
      GetProximaData = eventArgs.GetProximaData;

      DataSelecionadaAlterada?.Invoke(this, eventArgs);
    }

    public void SelecionaTodoOPeriodo()
    {
      DataInicialSelecionada = PeriodoPermitido.Inicial;
      DataFinalSelecionada = PeriodoPermitido.Final;

      PainelPeriodoControl.SelecionaTodoOPeriodo();

      DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs($"Todo o período", DataInicialSelecionada, DataFinalSelecionada));
    }

    private void PainelPeriodo_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
    {
      DataAlterada(sender, e);
    }

    private void PainelMes_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
    {
      DataAlterada(sender, e);
    }

    private void PainelAno_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
    {
      DataAlterada(sender, e);
    }



    private void PainelTrimestre_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
    {
      DataAlterada(sender, e);
    }

    private void PainelSemestre_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
    {
      DataAlterada(sender, e);
    }

    /// <summary>
    /// Does nothing until a callback has been stored. The result is clamped to PeriodoPermitido
    /// when one is set. For example, a callback returning 2020-01-01 to 2020-12-31 with Inicial
    /// 2020-06-01 yields 2020-06-01 to 2020-12-31.
    /// </summary>
    public void DataAnterior()
    {
      if (GetDataAnterior != null)
      {
        var retorno = GetDataAnterior(DataInicialSelecionada, DataFinalSelecionada);
        var permitido = PeriodoPermitido;

        DataAlterada(this, new DataAlteradaEventArgs(
          retorno.NomePeriodo,
          permitido != null && permitido.Inicial > retorno.DataInicial ? permitido.Inicial : retorno.DataInicial,
          permitido != null && permitido.Final < retorno.DataFinal ? permitido.Final : retorno.DataFinal,
          GetDataAnterior, GetProximaData,
          retorno.PeriodoCustomizado));
      }
    }

    /// <summary>
    /// Unlike DataAnterior, this requires PeriodoPermitido to be non-null. For example, a returned
    /// range of 2024-07-01 to 2024-07-31 with Final 2024-07-15 becomes 2024-07-01 to 2024-07-15.
    /// The same callbacks and PeriodoCustomizado are passed forward.
    /// </summary>
    public void ProximaData()
    {
      if (GetProximaData != null)
      {
        var retorno = GetProximaData(DataInicialSelecionada, DataFinalSelecionada);

        DataAlterada(this, new DataAlteradaEventArgs(
          retorno.NomePeriodo,
          PeriodoPermitido.Inicial < retorno.DataInicial ? retorno.DataInicial : PeriodoPermitido.Inicial,
          PeriodoPermitido.Final > retorno.DataFinal ? retorno.DataFinal : PeriodoPermitido.Final, GetDataAnterior,
          GetProximaData,
          retorno.PeriodoCustomizado));
      }
    }

    /// <summary>
    /// Walks every visual descendant of PainelPrincipal and unchecks only the radios whose
    /// GroupName equals RadioGroupName. While RadioGroupName is null, no radio matches.
    /// </summary>
    public void DesmarcaRadios()
    {
      foreach (var radioButton in PainelPrincipal.FindVisualChildren<RadioButton>())
      {
        if (radioButton.GroupName != null && radioButton.GroupName == RadioGroupName)
        {
          radioButton.IsChecked = false;
        }
      }
    }

    /// <summary>
    /// A manually edited range no longer matches any preset, so the preset radios are cleared.
    /// </summary>
    private void PainelPeriodo_EdicaoManualFinalizada(object sender, EventArgs e)
    {
      DesmarcaRadios();
    }
  }
}
