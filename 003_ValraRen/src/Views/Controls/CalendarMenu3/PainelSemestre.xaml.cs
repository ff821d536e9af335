/*
 * Lists the semesters of an allowed period as radio items and reports the picked semester, clipped
 * to that period, to any subscriber. Setting PeriodoPermitido rebuilds Semestres in descending
 * order, flagging the item that matches the remembered semester number and year. Checking a radio
 * button stores that pair and raises DataSelecionadaAlterada with the clipped range and two
 * callbacks. Each callback steps one semester back or forward from a start date, stores the new
 * pair, rebuilds the list so the flag follows, and returns the new range and label.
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

public partial class PainelSemestre : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Written by the radio handler and by both step callbacks; read only by CarregaListaSemestres
    /// to set each item's Selecionado.
    /// </summary>
    private eSemestre _numeroSemestreSelecionado;
    private int _numeroAnoSelecionado;
    
    
    /// <summary>
    /// Defaults to an empty string and has no change callback, so setting it never rebuilds the
    /// list.
    /// </summary>
    public static readonly DependencyProperty RadioGroupNameProperty =
        DependencyProperty.Register(
            nameof(RadioGroupName),
            typeof(string),
            typeof(PainelSemestre), new FrameworkPropertyMetadata(string.Empty));
    
    /// <summary>
    /// A change runs OnPeriodoPermitidoAlterado, which rebuilds the list; a null value leaves the
    /// current list as it is, because CarregaListaSemestres returns early.
    /// </summary>
    public static readonly DependencyProperty PeriodoPermitidoProperty =
           DependencyProperty.Register(nameof(PeriodoPermitido), typeof(Periodo), typeof(PainelSemestre), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPeriodoPermitidoAlterado));

    public string RadioGroupName
    {
        get => (string)GetValue(RadioGroupNameProperty);
        set => SetValue(RadioGroupNameProperty, value);
    }
    
    public Periodo PeriodoPermitido
    {
        get => (Periodo)GetValue(PeriodoPermitidoProperty);
        set => SetValue(PeriodoPermitidoProperty, value);
    }

    private List<SemestreItem> _semestres = [];
    
    public List<SemestreItem> Semestres
    {
        get => _semestres;
        set
        {
            // List equality here is by reference, so the fresh list assigned by
            // CarregaListaSemestres always raises PropertyChanged.
            if (Equals(_semestres, value))
                return;
            _semestres = value;
            OnPropertyChanged();
        }
    }
  
    private static void OnPeriodoPermitidoAlterado(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not PainelSemestre painelSemestre) return;
        painelSemestre.CarregaListaSemestres();
    }

    public event PropertyChangedEventHandler PropertyChanged;
    
    public PainelSemestre()
    {
        InitializeComponent();
    }

    public event EventHandler<DataAlteradaEventArgs> DataSelecionadaAlterada;

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
    }

    /// <summary>
    /// Takes the semesters between the period bounds from Semestre.GetSemestres and sorts them
    /// descending by Semestre's default comparison.
    /// </summary>
    public void CarregaListaSemestres()
    {
        if (PeriodoPermitido is null)
            return;
        var semestresSeguidos = new List<SemestreItem>();
        var novosSemestres =
           Semestre.GetSemestres(PeriodoPermitido.Inicial, PeriodoPermitido.Final)
                .OrderByDescending(semestre => semestre)
                .Select(semestre => new SemestreItem()
                {
                    Semestre = semestre,
                    Selecionado = _numeroSemestreSelecionado == semestre.NumeroSemestre && _numeroAnoSelecionado == semestre.Ano
                });
        // The Select query runs only here, so each flag reflects the remembered pair at the moment
        // of the rebuild.
        semestresSeguidos.AddRange(novosSemestres);
        Semestres = new List<SemestreItem>(semestresSeguidos);
    }
   
    private void RadioButtonSemestre_Checked(object sender, RoutedEventArgs e)
    {
        if (sender is not RadioButton radioBtn) return;
        if (PeriodoPermitido is null) return;
        
        // Tag must hold a Semestre, or the cast throws.
        var semestre = (Semestre)radioBtn.Tag;
        _numeroSemestreSelecionado = semestre.NumeroSemestre;
        _numeroAnoSelecionado = semestre.Ano;
        
        // Clips the semester to the period: a semester from 1 Jan to 30 Jun with a period from 10
        // Mar to 31 Dec yields 10 Mar to 30 Jun.
        var inicio = (semestre.Inicial < PeriodoPermitido.Inicial ? PeriodoPermitido.Inicial : semestre.Inicial);
        var fim = (semestre.Final > PeriodoPermitido.Final ? PeriodoPermitido.Final : semestre.Final);
        // The two callbacks capture this control, so later back and forward requests update this
        // panel's own selection and list.
        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(
            $"{semestre}",
            inicio,
            fim,
            (dataInicial, dataFinal) =>
            {
                // Retorno Semestral.
                var semestreAtual = Semestre.GetSemestre(Semestre.GetSemestre(dataInicial).Inicial.AddMonths(-6));
                // Example: with the period starting 10 Mar and dataInicial in the semester holding
                // 10 Mar, the step lands on a semester ending before 10 Mar, so the semester
                // holding 10 Mar is used again and repeated back steps stay there.
                if (semestreAtual.Final < PeriodoPermitido.Inicial)
                    semestreAtual = Semestre.GetSemestre(PeriodoPermitido.Inicial);
                // Stored before the rebuild so the new list marks the semester just reached.
                // Stepping back from any day of a semester goes to its start minus six months,
                // which lands in the previous semester, but never before the allowed period.
                _numeroSemestreSelecionado = semestreAtual.NumeroSemestre;
                _numeroAnoSelecionado = semestreAtual.Ano;
                
                // Rebuilt before returning, so the list already shows the new mark when the caller
                // applies the range.
                CarregaListaSemestres();
                // PainelDatas.DataAnterior clips the returned range to the allowed period.
                return new RetornoMudancaData(semestreAtual.Inicial, semestreAtual.Final, $"{semestreAtual}");
            },
            (dataInicial, dataFinal) =>
            {
                // Avanço Semestral.
                var semestreAtual = Semestre.GetSemestre(Semestre.GetSemestre(dataInicial).Inicial.AddMonths(6));
                // No bound against PeriodoPermitido.Final is applied in this step, and the
                // returned range is the whole next semester.
                _numeroSemestreSelecionado = semestreAtual.NumeroSemestre;
                _numeroAnoSelecionado = semestreAtual.Ano;
                
                CarregaListaSemestres();
                return new RetornoMudancaData(semestreAtual.Inicial, semestreAtual.Final, $"{semestreAtual}");
            }));
    }

    protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}

/// <summary>
/// Item type behind PainelTrimestre's list; both members are required, so every initializer must
/// set them.
/// </summary>
public struct TrimestreItem
{
    public required Trimestre Trimestre { get; init; }
    public required bool Selecionado { get; init; }
}
