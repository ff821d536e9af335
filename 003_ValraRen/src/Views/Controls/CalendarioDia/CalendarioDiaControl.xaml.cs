/*
 * Shows one selected day with its description and weekday name, plus back and forward flags
 * limited by a first and last sales date. Setting DataSelecionada, from a binding or from the two
 * day-step commands, fires the dependency property callback. That callback forwards to the
 * instance method, which recomputes the texts and navigation flags and unchecks the calendar
 * toggle. The derived values live in plain fields whose setters raise PropertyChanged only when
 * the value actually differs.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Controls.CalendarioDia;

public partial class CalendarioDiaControl : UserControl, INotifyPropertyChanged
{
    private bool _botoesDeNavegacao = true;
    private bool _visualizacaoCompleta = true;
    private bool _possuiDataAnterior;
    private bool _possuiProximaData;
    private string? _descricaoDia;
    private string? _nomeDiaSemana;

    public static readonly DependencyProperty DataSelecionadaProperty =
        DependencyProperty.Register(nameof(DataSelecionada), typeof(DateOnly), typeof(CalendarioDiaControl), new FrameworkPropertyMetadata(default(DateOnly), propertyChangedCallback: OnDataSelecionadaChanged));

    public static readonly DependencyProperty PrimeiroDiaComVendasProperty =
        DependencyProperty.Register(nameof(PrimeiroDiaComVendas), typeof(DateOnly), typeof(CalendarioDiaControl), new FrameworkPropertyMetadata(default(DateOnly)));

    public static readonly DependencyProperty UltimoDiaComVendasProperty =
        DependencyProperty.Register(nameof(UltimoDiaComVendas), typeof(DateOnly), typeof(CalendarioDiaControl), new FrameworkPropertyMetadata(default(DateOnly)));

    public DateOnly DataSelecionada
    {
        get => (DateOnly)GetValue(DataSelecionadaProperty);
        set => SetValue(DataSelecionadaProperty, value);
    }
    /// <summary>
    /// WPF passes the owner as a DependencyObject; the as-cast with a null-conditional call skips
    /// anything that is not this control.
    /// </summary>
    private static void OnDataSelecionadaChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        => (dependencyObject as CalendarioDiaControl)?.OnDataSelecionadaChanged();
    public void OnDataSelecionadaChanged()
    {
        DescricaoDia = DataSelecionada.GetDescricaoDia();
        NomeDiaSemana = DataSelecionada.GetNomeDiaDaSemana();

        // Both flags are forced false when BotoesDeNavegacao is off. Example with bounds of 1
        // March and 31 March: selecting 1 March gives PossuiDataAnterior false and
        // PossuiProximaData true. The bounds are read only here, so changing them alone leaves the
        // flags as they were computed at the last date change.
        PossuiDataAnterior = BotoesDeNavegacao && DataSelecionada > PrimeiroDiaComVendas;
        PossuiProximaData = BotoesDeNavegacao && DataSelecionada < UltimoDiaComVendas;

        // Unchecks the calendar toggle defined in the markup after every date change.
        BotaoCalendario.IsChecked = false;
    }

    public DateOnly PrimeiroDiaComVendas
    {
        get => (DateOnly)GetValue(PrimeiroDiaComVendasProperty);
        set => SetValue(PrimeiroDiaComVendasProperty, value);
    }

    public DateOnly UltimoDiaComVendas
    {
        get => (DateOnly)GetValue(UltimoDiaComVendasProperty);
        set => SetValue(UltimoDiaComVendasProperty, value);
    }

    public bool BotoesDeNavegacao
    {
        get => _botoesDeNavegacao;
        set
        {
            // An equal value returns early, so no notification is raised; the setters below follow
            // the same guard, using ordinal comparison for the text properties. Changing this flag
            // does not recompute the navigation flags until the next date change.
            if (_botoesDeNavegacao == value) return;
            _botoesDeNavegacao = value;
            OnPropertyChanged();
        }
    }

    public bool VisualizacaoCompleta
    {
        get => _visualizacaoCompleta;
        set
        {
            if (_visualizacaoCompleta == value) return;
            _visualizacaoCompleta = value;
            OnPropertyChanged();
        }
    }

    public bool PossuiDataAnterior
    {
        get => _possuiDataAnterior;
        set
        {
            if (_possuiDataAnterior == value) return;
            _possuiDataAnterior = value;
            OnPropertyChanged();
        }
    }

    public bool PossuiProximaData
    {
        get => _possuiProximaData;
        set
        {
            if (_possuiProximaData == value) return;
            _possuiProximaData = value;
            OnPropertyChanged();
        }
    }

    public string? DescricaoDia
    {
        get => _descricaoDia;
        set
        {
            if (string.Equals(_descricaoDia, value, StringComparison.Ordinal)) return;
            _descricaoDia = value;
            OnPropertyChanged();
        }
    }

    public string? NomeDiaSemana
    {
        get => _nomeDiaSemana;
        set
        {
            if (string.Equals(_nomeDiaSemana, value, StringComparison.Ordinal)) return;
            _nomeDiaSemana = value;
            OnPropertyChanged();
        }
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    public CalendarioDiaControl()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Each read builds a new command. Running it steps the date by one day through the
    /// DataSelecionada setter, which triggers the same change callback; the command does not check
    /// the navigation flags itself.
    /// </summary>
    public ICommand IrParaDataAnterior => new Helpers.Command(() => DataSelecionada = DataSelecionada.AddDays(-1));
    public ICommand IrParaProximaData => new Helpers.Command(() => DataSelecionada = DataSelecionada.AddDays(+1));

    /// <summary>
    /// CallerMemberName supplies the calling property's name, so each setter calls this without an
    /// argument.
    /// </summary>
    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
}
