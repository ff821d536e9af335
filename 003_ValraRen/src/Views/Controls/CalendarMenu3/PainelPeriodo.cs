/*
 * A WPF user control for picking a date range inside an allowed period, either with preset radio
 * buttons (last day, last 7/30/90/180/365 days, whole period) or with two date pickers. Dependency
 * properties hold the allowed period and the selected start and end as DateOnly. DateTime copies
 * of those values are kept in sync in both directions, and equality checks stop the round trip
 * from looping. Setting the allowed period recomputes flags saying which presets fit inside it.
 * Preset handlers raise DataSelecionadaAlterada with callbacks that shift the range earlier or
 * later; picker edits raise it only while EhEdicaoManual is true, followed by
 * EdicaoManualFinalizada.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Controls.CalendarMenu3;

public partial class PainelPeriodo : UserControl, INotifyPropertyChanged
{
    #region Campos (DependencyProperty)

    /// <summary>
    /// Plain string dependency property with a null default and no change callback.
    /// </summary>
    public static readonly DependencyProperty RadioGroupNameProperty =DependencyProperty.Register(nameof(RadioGroupName),typeof(string),typeof(PainelPeriodo),new FrameworkPropertyMetadata(null));

    /// <summary>
    /// True while a date picker holds focus. OnDataSelecionadaChanged raises its events only while
    /// this is true, so date changes made by the preset handlers while it is false raise nothing
    /// from that path.
    /// </summary>
    private bool _ehEdicaoManual;
    public bool EhEdicaoManual
    {
        get => _ehEdicaoManual;
        set => SetProperty(ref _ehEdicaoManual, value);
    }
    public string RadioGroupName
    {
        get => (string)GetValue(RadioGroupNameProperty);
        set => SetValue(RadioGroupNameProperty, value);
    }
    #endregion
    
    #region Propriedades (DependencyProperty)

    /// <summary>
    /// Changing the allowed period runs OnPeriodoPermitidoChanged, which refreshes the DateTime
    /// copies of its bounds and the preset flags.
    /// </summary>
    public static readonly DependencyProperty PeriodoPermitidoProperty = DependencyProperty.Register(nameof(PeriodoPermitido), typeof(Periodo), typeof(PainelPeriodo), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPeriodoPermitidoChanged));
    /// <summary>
    /// Both selected-date properties share OnDataSelecionadaChanged and default to
    /// DateOnly.MinValue, since default(DateOnly) is that value.
    /// </summary>
    public static readonly DependencyProperty DataInicialSelecionadaProperty = DependencyProperty.Register(nameof(DataInicialSelecionada), typeof(DateOnly), typeof(PainelPeriodo), new FrameworkPropertyMetadata(default(DateOnly), FrameworkPropertyMetadataOptions.None, OnDataSelecionadaChanged));
    public static readonly DependencyProperty DataFinalSelecionadaProperty = DependencyProperty.Register(nameof(DataFinalSelecionada), typeof(DateOnly), typeof(PainelPeriodo), new FrameworkPropertyMetadata(default(DateOnly), FrameworkPropertyMetadataOptions.None, OnDataSelecionadaChanged));

    public Periodo PeriodoPermitido
    {
        get => (Periodo)GetValue(PeriodoPermitidoProperty);
        set => SetValue(PeriodoPermitidoProperty, value);
    }
    public DateOnly DataInicialSelecionada
    {
        get => (DateOnly)GetValue(DataInicialSelecionadaProperty);
        set => SetValue(DataInicialSelecionadaProperty, value);
    }
    public DateOnly DataFinalSelecionada
    {
        get => (DateOnly)GetValue(DataFinalSelecionadaProperty);
        set => SetValue(DataFinalSelecionadaProperty, value);
    }
    
    #endregion
    
    #region Propriedades de controle

    /// <summary>
    /// DateTime copies of the DateOnly values, always at midnight when written from the DateOnly
    /// side, for bindings that work with DateTime.
    /// </summary>
    private DateTime _periodoPermitidoInicialControle;
    private DateTime _periodoPermitidoFinalControle;
    private DateTime _dataSelecionadaInicialControle;
    private DateTime _dataSelecionadaFinalControle;

    public DateTime PeriodoPermitidoInicialControle
    {
        get => _periodoPermitidoInicialControle;
        set => SetProperty(ref _periodoPermitidoInicialControle, value);
    }
    public DateTime PeriodoPermitidoFinalControle
    {
        get => _periodoPermitidoFinalControle;
        set => SetProperty(ref _periodoPermitidoFinalControle, value);
    }

    public DateTime DataSelecionadaInicialControle
    {
        get => _dataSelecionadaInicialControle;
        // The onChanged callback pushes a new DateTime back into the DateOnly dependency property.
        // It runs only when SetProperty sees a different value.
        set => SetProperty(ref _dataSelecionadaInicialControle, value, onChanged: OnDataSelecionadaInicialControleChanged);
    }

    public DateTime DataSelecionadaFinalControle
    {
        get => _dataSelecionadaFinalControle;
        set => SetProperty(ref _dataSelecionadaFinalControle, value, onChanged: OnDataSelecionadaFinalControleChanged);
    }

    /// <summary>
    /// Converts the DateTime back to DateOnly and writes the dependency property only if the date
    /// differs. That write fires OnDataSelecionadaChanged, which writes this copy again;
    /// SetProperty then finds an equal value and the cycle stops.
    /// </summary>
    public void OnDataSelecionadaInicialControleChanged()
    {
        var novaData = DataSelecionadaInicialControle.ToDateOnly();
        if (novaData == DataInicialSelecionada) 
            return;
        DataInicialSelecionada = novaData;
    }

    /// <summary>
    /// Same round trip as the start date, for the end date.
    /// </summary>
    public void OnDataSelecionadaFinalControleChanged()
    {
        var novaData = DataSelecionadaFinalControle.ToDateOnly();
        if (novaData == DataFinalSelecionada) 
            return;
        DataFinalSelecionada = novaData;
    }

    #endregion
    
    #region Campos de habilitar/desabilitar

    /// <summary>
    /// Flags for each "last N days" preset, set only by AtualizaPeriodoPermitido.
    /// </summary>
    private bool _ultimos7DiasHabilitado;
    private bool _ultimos30DiasHabilitado;
    private bool _ultimos90DiasHabilitado;
    private bool _ultimos180DiasHabilitado;
    private bool _ultimos365DiasHabilitado;

    public bool Ultimos7DiasHabilitado
    {
        get => _ultimos7DiasHabilitado;
        private set => SetProperty(ref _ultimos7DiasHabilitado, value);
    }
    public bool Ultimos30DiasHabilitado
    {
        get => _ultimos30DiasHabilitado; 
        private set => SetProperty(ref _ultimos30DiasHabilitado, value);
    }
    public bool Ultimos90DiasHabilitado
    {
        get => _ultimos90DiasHabilitado;
        private set => SetProperty(ref _ultimos90DiasHabilitado, value);
    }
    public bool Ultimos180DiasHabilitado
    {
        get => _ultimos180DiasHabilitado;
        private set => SetProperty(ref _ultimos180DiasHabilitado, value);
    }
    public bool Ultimos365DiasHabilitado
    {
        get => _ultimos365DiasHabilitado;
        private set => SetProperty(ref _ultimos365DiasHabilitado, value);
    }
    /// <summary>
    /// Static dependency-property callback that forwards to the instance method.
    /// </summary>
    private static void OnPeriodoPermitidoChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is not PainelPeriodo self)
            return;
        
        self.AtualizaPeriodoPermitido();
    }

    /// <summary>
    /// A null period returns early and leaves the previous flags and bounds unchanged.
    /// </summary>
    private void AtualizaPeriodoPermitido()
    { 
        if (PeriodoPermitido is null)
            return;
        
        PeriodoPermitidoInicialControle = PeriodoPermitido.Inicial.ToDateTime(TimeOnly.MinValue);
        PeriodoPermitidoFinalControle = PeriodoPermitido.Final.ToDateTime(TimeOnly.MinValue);

        // A preset is flagged only when the span returned by DiasAte reaches its length. For
        // example, a span of 45 sets the 7 and 30 flags to true and the 90, 180 and 365 flags to
        // false.
        var dias = PeriodoPermitido.Inicial.DiasAte(PeriodoPermitido.Final);

        Ultimos7DiasHabilitado = dias >= 7;
        Ultimos30DiasHabilitado = dias >= 30;
        Ultimos90DiasHabilitado = dias >= 90;
        Ultimos180DiasHabilitado = dias >= 180;
        Ultimos365DiasHabilitado = dias >= 365;
    }

    /// <summary>
    /// Runs when either selected date changes, and always rewrites both DateTime copies. During
    /// manual editing, each single-date change raises the events right away. Changing only the
    /// start therefore reports the new start with the current end, and the trailing true marks the
    /// change as manual.
    /// </summary>
    private static void OnDataSelecionadaChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is not PainelPeriodo self)
            return;

        self.DataSelecionadaInicialControle = self.DataInicialSelecionada.ToDateTime(TimeOnly.MinValue);
        self.DataSelecionadaFinalControle = self.DataFinalSelecionada.ToDateTime(TimeOnly.MinValue);
        
        if (self.EhEdicaoManual)
        {
            var rangeString = DateTimeHelpers.GetRangeString(self.DataInicialSelecionada, self.DataFinalSelecionada);
            self.DataSelecionadaAlterada?.Invoke(self, new DataAlteradaEventArgs(rangeString, self.DataInicialSelecionada, self.DataFinalSelecionada, true));
            self.EdicaoManualFinalizada?.Invoke(self, EventArgs.Empty);
        }
    }
    #endregion
    
    #region Eventos

    public event EventHandler<DataAlteradaEventArgs>? DataSelecionadaAlterada;
    
    public event EventHandler? EdicaoManualFinalizada;
    #endregion
   
    /// <summary>
    /// Construtor Padrão
    /// </summary>
    public PainelPeriodo()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Selects just the last allowed day. The first callback steps one day earlier and unchecks the
    /// radio. The second steps one day later and re-checks it only when it lands on the last
    /// allowed day. Example: with a final day of the 10th, going back gives the 9th, and going
    /// forward from the 9th gives the 10th, which is checked again and named "Último dia".
    /// </summary>
    private void RadioUltimaDia_Checked(object sender, RoutedEventArgs e)
    {
        DataInicialSelecionada = PeriodoPermitido.Final;
        DataFinalSelecionada = PeriodoPermitido.Final;
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs("Último dia", PeriodoPermitido.Final, PeriodoPermitido.Final,
            (dataInicial, _) =>
            {
                var novaData = dataInicial.AddDays(-1);
                RadioUltimaDia.IsChecked = false;
                return new RetornoMudancaData(novaData, novaData, "Dia");
            },
            (dataInicial, dataFinal) =>
            {
                var novaData = dataInicial.AddDays(1);

                var selecionado = novaData == PeriodoPermitido.Final;
                RadioUltimaDia.IsChecked = selecionado;

                var nomePeriodo = selecionado ? "Último dia" : "Dia";
                
                return new RetornoMudancaData(novaData, novaData, nomePeriodo);
            }));
    }
    
    private void RadioUltimos7Dias_Checked(object sender, RoutedEventArgs e)
    {
        // The range runs from Final minus 7 through Final. The callbacks shift by 8 days so a step
        // moves to the next block without overlapping the current one.
        DataInicialSelecionada = PeriodoPermitido.Final.AddDays(-7);
        DataFinalSelecionada = PeriodoPermitido.Final;

        const string nomeDoPeriodo = "Últimos 7 dias";
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(nomeDoPeriodo, DataInicialSelecionada, DataFinalSelecionada,
            (dataInicial, dataFinal) =>
            {
                RadioUltimos7Dias.IsChecked = false;
                return new RetornoMudancaData(dataInicial.AddDays(-8), dataFinal.AddDays(-8), "7 dias");
            },
            (dataInicial, dataFinal) =>
            {
                var novaInicial = dataInicial.AddDays(8);
                var novaFinal = dataFinal.AddDays(8);
                
                var selecionado = novaFinal == PeriodoPermitido.Final;
                RadioUltimos7Dias.IsChecked = selecionado;

                var nomePeriodo = selecionado ? "Últimos 7 dias" : "7 dias";
                
                return new RetornoMudancaData(novaInicial, novaFinal, nomePeriodo);
            }));
    }
    
    private void RadioUltimos30Dias_Checked(object sender, RoutedEventArgs e)
    {
        // Same scheme as the 7-day preset: range Final−30 to Final, with steps of 31 days.
        DataInicialSelecionada = PeriodoPermitido.Final.AddDays(-30);
        DataFinalSelecionada = PeriodoPermitido.Final;
        
        const string nomeDoPeriodo = "Últimos 30 dias";
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(nomeDoPeriodo, DataInicialSelecionada, DataFinalSelecionada,
            (dataInicial, dataFinal) =>
            {
                RadioUltimos30Dias.IsChecked = false;
                return new RetornoMudancaData(dataInicial.AddDays(-31), dataFinal.AddDays(-31), "30 dias");
            },
            (dataInicial, dataFinal) =>
            {
                var novaInicial = dataInicial.AddDays(31);
                var novaFinal = dataFinal.AddDays(31);
                
                var selecionado = novaFinal == PeriodoPermitido.Final;
                RadioUltimos30Dias.IsChecked = selecionado;
                
                var nomePeriodo = selecionado ? "Últimos 30 dias" : "30 dias";
                
                return new RetornoMudancaData(novaInicial, novaFinal, nomePeriodo);
            }));
    }
    
    private void RadioUltimos90Dias_Checked(object sender, RoutedEventArgs e)
    {
        // Same scheme with 90 days and steps of 91. The end passed here is PeriodoPermitido.Final,
        // which is the value just assigned to DataFinalSelecionada.
        DataInicialSelecionada = PeriodoPermitido.Final.AddDays(-90);
        DataFinalSelecionada = PeriodoPermitido.Final;
        
        const string nomeDoPeriodo = "Últimos 90 dias";
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(nomeDoPeriodo, DataInicialSelecionada, PeriodoPermitido.Final,
            (dataInicial, dataFinal) =>
            {
                RadioUltimos90Dias.IsChecked = false;
                return new RetornoMudancaData(dataInicial.AddDays(-91), dataFinal.AddDays(-91), "90 dias");
            },
            (dataInicial, dataFinal) =>
            {
                var novaInicial = dataInicial.AddDays(91);
                var novaFinal = dataFinal.AddDays(91);
                
                var selecionado = novaFinal == PeriodoPermitido.Final;
                RadioUltimos90Dias.IsChecked = selecionado;
                
                var nomePeriodo = selecionado ? "Últimos 90 dias" : "90 dias";
                
                return new RetornoMudancaData(novaInicial, novaFinal, nomePeriodo);
            }));
    }

    private void RadioUltimos180Dias_Checked(object sender, RoutedEventArgs e)
    {
        // Same scheme with 180 days and steps of 181.
        DataInicialSelecionada = PeriodoPermitido.Final.AddDays(-180);
        DataFinalSelecionada = PeriodoPermitido.Final;
        
        const string nomeDoPeriodo = "Últimos 180 dias";
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(nomeDoPeriodo, DataInicialSelecionada, DataFinalSelecionada,
            (dataInicial, dataFinal) =>
            {
                RadioUltimos180Dias.IsChecked = false;
                return new RetornoMudancaData(dataInicial.AddDays(-181), dataFinal.AddDays(-181), "180 dias");
            },
            (dataInicial, dataFinal) =>
            {
                var novaInicial = dataInicial.AddDays(181);
                var novaFinal = dataFinal.AddDays(181);
                
                var selecionado = novaFinal == PeriodoPermitido.Final;
                RadioUltimos180Dias.IsChecked = selecionado;
                
                var nomePeriodo = selecionado ? "Últimos 180 dias" : "180 dias";
                
                return new RetornoMudancaData(novaInicial, novaFinal, nomePeriodo);
            }));
    }

    private void RadioUltimos365Dias_Checked(object sender, RoutedEventArgs e)
    {
        // Same scheme with 365 days and steps of 366.
        DataInicialSelecionada = PeriodoPermitido.Final.AddDays(-365);
        DataFinalSelecionada = PeriodoPermitido.Final;
        
        const string nomeDoPeriodo = "Últimos 365 dias";
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(nomeDoPeriodo, DataInicialSelecionada, DataFinalSelecionada,
            (dataInicial, dataFinal) =>
            {
                RadioUltimos365Dias.IsChecked = false;
                return new RetornoMudancaData(dataInicial.AddDays(-366), dataFinal.AddDays(-366), "365 dias");
            },
            (dataInicial, dataFinal) =>
            {
                var novaInicial = dataInicial.AddDays(366);
                var novaFinal = dataFinal.AddDays(366);
                
                var selecionado = novaFinal == PeriodoPermitido.Final;
                RadioUltimos365Dias.IsChecked = selecionado;
                
                var nomePeriodo = selecionado ? "Últimos 365 dias" : "365 dias";
                
                return new RetornoMudancaData(novaInicial, novaFinal, nomePeriodo);
            }));
    }

    /// <summary>
    /// Checks the whole-period radio instead of setting the dates directly.
    /// </summary>
    public void SelecionaTodoOPeriodo()
    {
        RadioTodoOPeriodo.IsChecked = true;
    }
    
    /// <summary>
    /// Does nothing when there is no period or when either bound is DateOnly.MinValue, the default
    /// of an unset DateOnly.
    /// </summary>
    private void RadioTodoOPeriodo_Checked(object sender, RoutedEventArgs e)
    {
        if (PeriodoPermitido is null || PeriodoPermitido.Inicial == DateOnly.MinValue)
            return;
        
        if (PeriodoPermitido.Final == DateOnly.MinValue)
            return;
        DataInicialSelecionada = PeriodoPermitido.Inicial;
        DataFinalSelecionada = PeriodoPermitido.Final;
        // No step callbacks are passed here, unlike the other presets.
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs("Todo o período", DataInicialSelecionada, DataFinalSelecionada));
    }

    /// <summary>
    /// Focus on either picker turns manual-edit mode on, and losing focus turns it off. Keyboard
    /// focus also turns it on.
    /// </summary>
    private void DatePickerInicial_GotFocus(object sender, RoutedEventArgs e)
    {
        EhEdicaoManual = true;
    }

    private void DatePickerInicial_LostFocus(object sender, RoutedEventArgs e)
    {
        EhEdicaoManual = false;
    }

    private void DatePickerFinal_GotFocus(object sender, RoutedEventArgs e)
    {
        EhEdicaoManual = true;
    }

    private void DatePickerFinal_LostFocus(object sender, RoutedEventArgs e)
    {
        EhEdicaoManual = false;
    }

    private void DatePickerInicial_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        EhEdicaoManual = true;
    }

    private void DatePickerFinal_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        EhEdicaoManual = true;
    }
    
    #region PropertyChanged
    
    /// <summary>
    /// This event is automatically raised if some property changes.
    /// </summary>
    [field: NonSerialized()]
    public event PropertyChangedEventHandler? PropertyChanged;
    #endregion
    
    #region Base PropertyChanged
    
    /// <summary>
    /// Manually raises the PropertyChanged-event for the specified property.
    /// </summary>
    /// <param name = "propertyName">The property to raise the event for.</param>
    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        // CallerMemberName fills in the calling property's name, so property setters can call this
        // without arguments.
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }
    
    /// <summary>
    /// Manually raises the PropertyChanged-event.
    /// </summary>
    /// <param name = "eventArgs">The PropertyChangedEventArgs argument.</param>
    protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }

    /// <summary>
    /// Updates the backing field and raises the PropertyChanged-event when the value changes.
    /// </summary>
    private void SetProperty<T>(ref T campo, T valor, Action? onChanged = null, [CallerMemberName] string? propertyName = null)
    {
        // Skipping equal values avoids redundant notifications and is what ends the loop between
        // the DateTime copies and the dependency properties.
        if (EqualityComparer<T>.Default.Equals(campo, valor))
            return;
        campo = valor;
        // onChanged runs before PropertyChanged is raised, so listeners see the dependency
        // property already updated.
        onChanged?.Invoke();
        OnPropertyChanged(propertyName);
    }
    #endregion
}
