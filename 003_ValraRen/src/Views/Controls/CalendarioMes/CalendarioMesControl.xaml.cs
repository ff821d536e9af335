/*
 * Month picker that shows one year at a time as twelve items, enabling only months inside
 * PeriodoPermitido and flagging MesSelecionado. Setting PeriodoPermitido or MesSelecionado runs
 * IniciaCalendario, which moves the visible year to the selected month's year or else the period's
 * final year. Any change of AnoVisivel, from that or from the previous and next buttons, rebuilds
 * MesesVisiveis and notifies the two year-navigation flags. Checking a month's radio button sets
 * MesSelecionado, which raises MesSelecionadoChanged and then re-initialises the calendar.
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

namespace ValraRen.Views.Controls.CalendarioMes;

public partial class CalendarioMesControl : UserControl, INotifyPropertyChanged
{
    private int _anoVisivel;

    /// <summary>
    /// A new GUID per instance, so two controls never hold the same value.
    /// </summary>
    public string RadioGroupName { get; } = Guid.NewGuid().ToString();

    public int AnoVisivel
    {
        get => _anoVisivel;
        private set
        {
            // An unchanged year returns here without rebuilding, which is why IniciaCalendario
            // also calls CarregaListaMeses itself.
            if (_anoVisivel == value)
                return;
            _anoVisivel = value;
            OnPropertyChanged(nameof(AnoAnteriorHabilitado));
            OnPropertyChanged(nameof(ProximoAnoHabilitado));
            // Rebuilds MesesVisiveis for the new year before AnoVisivel itself is announced.
            OnAnoVisivelChanged();
            OnPropertyChanged();
        }
    }

    public event EventHandler<MesSelecionadoEventArgs> MesSelecionadoChanged;

    public void OnAnoVisivelChanged()
    {
        CarregaListaMeses();
    }
    
    public static readonly DependencyProperty MesSelecionadoProperty =
        DependencyProperty.Register(nameof(MesSelecionado), typeof(Mes), typeof(CalendarioMesControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnMesSelecionadoChanged));

    private static void OnMesSelecionadoChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not CalendarioMesControl calendarioMesControl) return;
        // Raised before IniciaCalendario, so handlers see the new month while MesesVisiveis still
        // holds the previous list; it also fires when the value becomes null.
        calendarioMesControl.MesSelecionadoChanged?.Invoke(calendarioMesControl, new MesSelecionadoEventArgs(calendarioMesControl.MesSelecionado));
        calendarioMesControl.IniciaCalendario();
    }

    public static readonly DependencyProperty PeriodoPermitidoProperty =
        DependencyProperty.Register(nameof(PeriodoPermitido), typeof(Periodo), typeof(CalendarioMesControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPeriodoPermitidoChanged));

    private static void OnPeriodoPermitidoChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not CalendarioMesControl calendarioMesControl) return;
        calendarioMesControl.IniciaCalendario();
    }

    public Periodo PeriodoPermitido
    {
        get => (Periodo)GetValue(PeriodoPermitidoProperty);
        set => SetValue(PeriodoPermitidoProperty, value);
    }

    /// <summary>
    /// Example: a period from Jul 2022 to Mar 2024 with AnoVisivel 2022 gives false here and true
    /// for ProximoAnoHabilitado.
    /// </summary>
    public bool AnoAnteriorHabilitado => PeriodoPermitido is not null && AnoVisivel > PeriodoPermitido.Inicial.Year;
    public bool ProximoAnoHabilitado => PeriodoPermitido is not null && AnoVisivel < PeriodoPermitido.Final.Year;

    public Mes MesSelecionado
    {
        get => (Mes)GetValue(MesSelecionadoProperty);
        set => SetValue(MesSelecionadoProperty, value);
    }

    private List<MesItem> _mesesVisiveis;
    public List<MesItem> MesesVisiveis
    {
        get => _mesesVisiveis;
        private set
        {
            if (Equals(_mesesVisiveis, value))
                return;
            _mesesVisiveis = value;
            OnPropertyChanged();
        }
    }
    
    public event PropertyChangedEventHandler PropertyChanged;
    
    public CalendarioMesControl()
    {
        InitializeComponent();
    }

    public void IniciaCalendario()
    {
        if (PeriodoPermitido is null)
            return;

        // A selected month wins; without one, the period's last year is shown.
        AnoVisivel = MesSelecionado is null ? PeriodoPermitido.Final.Year : MesSelecionado.Final.Year;
        // Needed when the year stays the same, such as a period change within that year, because
        // the setter then skips the rebuild.
        CarregaListaMeses();
        OnPropertyChanged(nameof(AnoAnteriorHabilitado));
        OnPropertyChanged(nameof(ProximoAnoHabilitado));
    }

    public void CarregaListaMeses()
    {
        
        if (PeriodoPermitido is null)
            return;

        // Para o ano visível, define o intervalo de meses que podem ser selecionáveis.
        var mesInicialVisivel = (PeriodoPermitido.Inicial.Year == AnoVisivel ? PeriodoPermitido.Inicial.Month : 1);
        // Example: a period from 10 Mar 2023 to 20 Aug 2024 enables months 3 to 12 in 2023 and 1
        // to 8 in 2024; years in between enable all twelve.
        var mesFinalVisivel = (PeriodoPermitido.Final.Year == AnoVisivel ? PeriodoPermitido.Final.Month : 12);
        
        // Gera os meses do ano visível.
        MesesVisiveis = Enumerable.Range(1, 12)
            .Select(numeroMes => new MesItem()
            {
                Nome = DateTimeHelpers.GetNomeMesAbreviado(numeroMes),
                Numero = numeroMes,
                Habilitado = numeroMes >= mesInicialVisivel && numeroMes <= mesFinalVisivel,
                Selecionado = MesSelecionado is not null && numeroMes == (int)MesSelecionado.NumeroMes && AnoVisivel == MesSelecionado.Ano,
                Mes = Mes.GetMes(new DateOnly(AnoVisivel, numeroMes, 1), PeriodoPermitido)
            })
            .OrderBy(x => x.Numero)
            .ToList();
    }

    private void RadioButtonMes_Checked(object sender, RoutedEventArgs e)
    {
        if (sender is not RadioButton radioBtn) return;
        if (PeriodoPermitido is null) return;
        // Tag must hold a Mes; the assignment goes through OnMesSelecionadoChanged, which raises
        // MesSelecionadoChanged and re-initialises the calendar.
        MesSelecionado = (Mes)radioBtn.Tag;
    }

    private void ButtonAnterior_Click(object sender, RoutedEventArgs e)
    {
        // No bound check here; the setter rebuilds the list and re-notifies AnoAnteriorHabilitado
        // for the new year.
        AnoVisivel--;
    }

    private void ButtonProximo_Click(object sender, RoutedEventArgs e)
    {
        AnoVisivel++;
    }

    protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
    
}
