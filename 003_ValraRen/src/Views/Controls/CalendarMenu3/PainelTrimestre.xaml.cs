/*
 * Lists the quarters of an allowed period as radio items and reports the picked quarter, clipped
 * to that period, to any subscriber. Setting PeriodoPermitido rebuilds Trimestres through
 * Trimestre.GetTrimestres in descending order, flagging the item matching the remembered quarter
 * and year. Checking a radio button stores that pair and raises DataSelecionadaAlterada with the
 * clipped range plus back and forward callbacks. Each callback moves three months from the start
 * of the quarter holding dataInicial, stores the new pair, refreshes through DataAtualizada and
 * returns the new range and label.
 */
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.CalendarMenu3;

public partial class PainelTrimestre : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Written by the radio handler and both step callbacks; read by CarregaListaTrimestres to
    /// decide which item is flagged.
    /// </summary>
    private eTrimestre _numeroTrimestreSelecionado;
    private int _numeroAnoSelecionado;

    public static readonly DependencyProperty RadioGroupNameProperty =
        DependencyProperty.Register(
            nameof(RadioGroupName),
            typeof(string),
            typeof(PainelTrimestre), new FrameworkPropertyMetadata(string.Empty));

    /// <summary>
    /// A change rebuilds the list through OnPeriodoPermitidoAlterado; null leaves it untouched
    /// because CarregaListaTrimestres returns early.
    /// </summary>
    public static readonly DependencyProperty PeriodoPermitidoProperty =
           DependencyProperty.Register(nameof(PeriodoPermitido), typeof(Periodo), typeof(PainelTrimestre), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPeriodoPermitidoAlterado));
    
    public string RadioGroupName
    {
        get => (string)GetValue(RadioGroupNameProperty);
        set => SetValue(RadioGroupNameProperty, value);
    }
    
    private List<TrimestreItem> _trimestres = [];
    public List<TrimestreItem> Trimestres
    {
        get => _trimestres;
        set
        {
            // Reference equality, so each fresh list from CarregaListaTrimestres raises
            // PropertyChanged.
            if (Equals(_trimestres, value))
                return;
            _trimestres = value;
            OnPropertyChanged();
        }
    }
    
    public Periodo PeriodoPermitido
    {
        get => (Periodo)GetValue(PeriodoPermitidoProperty);
        set => SetValue(PeriodoPermitidoProperty, value);
    }

    private static void OnPeriodoPermitidoAlterado(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not PainelTrimestre painelTrimestre) return;
        painelTrimestre.CarregaListaTrimestres();
    }

    public event PropertyChangedEventHandler PropertyChanged;

    public PainelTrimestre()
    {
        InitializeComponent();
    }

    public event EventHandler<DataAlteradaEventArgs> DataSelecionadaAlterada;

    /// <summary>
    /// Public refresh used by both step callbacks; it only rebuilds the list from the current
    /// period and remembered pair.
    /// </summary>
    public void DataAtualizada()
    {
        CarregaListaTrimestres();
    }

    public void CarregaListaTrimestres()
    {
        if (PeriodoPermitido is null)
            return;
        var trimestresSeguidos = new List<TrimestreItem>();
        var novosTrimestres =
           Trimestre.GetTrimestres(PeriodoPermitido)
                .OrderByDescending(trimestre => trimestre)
                .Select(trimestre => new TrimestreItem()
                {
                    Trimestre = trimestre, 
                    Selecionado = _numeroTrimestreSelecionado == trimestre.NumeroTrimestre && _numeroAnoSelecionado == trimestre.Ano
                });
        // The Select query is evaluated here, so the flags use the pair stored just before this
        // call.
        trimestresSeguidos.AddRange(novosTrimestres);
        Trimestres = new List<TrimestreItem>(trimestresSeguidos);
    }

    private void RadioButtonTrimestre_Checked(object sender, RoutedEventArgs e)
    {
        if (sender is not RadioButton radioBtn) return;
        if (PeriodoPermitido is null) return;

        // Tag must hold a Trimestre, or the cast throws.
        var trimestre = (Trimestre)radioBtn.Tag;
        _numeroTrimestreSelecionado = trimestre.NumeroTrimestre;
        _numeroAnoSelecionado = trimestre.Ano;

        // Clips the quarter to the period: a quarter from 1 Jan to 31 Mar with a period starting
        // 15 Feb yields 15 Feb to 31 Mar.
        var inicio = (trimestre.Inicial < PeriodoPermitido.Inicial ? PeriodoPermitido.Inicial : trimestre.Inicial);
        var fim = (trimestre.Final > PeriodoPermitido.Final ? PeriodoPermitido.Final : trimestre.Final);
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(
            $"{trimestre}",
            inicio,
            fim,
            (dataInicial, dataFinal) =>
            {
                // Retorno trimestral.
                var trimestreAtual = Trimestre.GetTrimestre(Trimestre.GetTrimestre(dataInicial).Inicial.AddMonths(-3));
                // For a quarter starting 1 Apr, AddMonths(-3) gives 1 Jan and GetTrimestre returns
                // the quarter holding that day; this step checks no period bound and returns the
                // whole quarter.
                _numeroTrimestreSelecionado = trimestreAtual.NumeroTrimestre;
                _numeroAnoSelecionado = trimestreAtual.Ano;

                DataAtualizada();
                return new RetornoMudancaData(trimestreAtual.Inicial, trimestreAtual.Final, $"{trimestreAtual}");
            },
            (dataInicial, dataFinal) =>
            {
                // Avanço trimestral.
                var trimestreAtual = Trimestre.GetTrimestre(Trimestre.GetTrimestre(dataInicial).Inicial.AddMonths(3));
                // Same as the back step but three months ahead, also with no check against the
                // period.
                _numeroTrimestreSelecionado = trimestreAtual.NumeroTrimestre;
                _numeroAnoSelecionado = trimestreAtual.Ano;
                DataAtualizada();
                return new RetornoMudancaData(trimestreAtual.Inicial, trimestreAtual.Final, $"{trimestreAtual}");
            }));
    }

    protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
