/*
 * Shows twelve month entries for the year in Ano and enables only the months inside
 * PeriodoPermitido. It marks a month as selected when Ano equals the year in which that month was
 * chosen. A new PeriodoPermitido moves Ano to the final year, then refreshes the list and the
 * arrow flags. Checking a month radio clamps that month into the allowed period and raises
 * DataSelecionadaAlterada with previous/next-month callbacks. Those callbacks also move Ano and
 * rebuild the list. Setting Ano alone refreshes nothing; OnAnoChanged rebuilds the months and the
 * arrow flags.
 */
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.CalendarMenu3;

public partial class PainelMes : UserControl, INotifyPropertyChanged
{
    public static readonly DependencyProperty RadioGroupNameProperty = DependencyProperty.Register
        (nameof(RadioGroupName), typeof(string), typeof(PainelMes), new FrameworkPropertyMetadata(string.Empty));
    public string RadioGroupName
    {
        get => (string)GetValue(RadioGroupNameProperty);
        set => SetValue(RadioGroupNameProperty, value);
    }

    public static readonly DependencyProperty PeriodoPermitidoProperty = DependencyProperty.Register
        (nameof(PeriodoPermitido), typeof(Periodo), typeof(PainelMes), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPeriodoPermitidoAlterado));

    public Periodo PeriodoPermitido
    {
        get => (Periodo)GetValue(PeriodoPermitidoProperty);
        set => SetValue(PeriodoPermitidoProperty, value);
    }

    /// <summary>
    /// DataAtualizada runs first because BotoesHabilitados reads the Ano it sets.
    /// </summary>
    private static void OnPeriodoPermitidoAlterado(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not PainelMes painelMes) return;

        painelMes.DataAtualizada();
        painelMes.BotoesHabilitados();
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    public event EventHandler<DataAlteradaEventArgs>? DataSelecionadaAlterada;

    public List<MesItem> Meses { get; set; } = new List<MesItem>();

    public int Ano { get; set; }

    public void OnAnoChanged()
    {
        CarregaListaMeses();
        BotoesHabilitados();
    }

    public bool AnoAnteriorHabilitado { get; set; }

    public bool ProximoAnoHabilitado { get; set; }

    /// <summary>
    /// Month (1 to 12) last chosen; it stays 0 until then, so no entry is selected.
    /// </summary>
    public int NumeroMesSelecionado { get; set; }

    /// <summary>
    /// Year of the last chosen month, kept apart from Ano so the mark shows only while that year is
    /// displayed.
    /// </summary>
    public int AnoMesSelecionado { get; set; }

    public PainelMes()
    {
        InitializeComponent();
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
    }

    public void DataAtualizada()
    {
        if (PeriodoPermitido is null) return;

        // Opens the panel on the final year of the allowed period.
        Ano = PeriodoPermitido.Final.Year;
        CarregaListaMeses();
    }

    public void CarregaListaMeses()
    {
        if (PeriodoPermitido is null) return;

        // Months are cut only in the period's first and last years; e.g. Inicial 2022-03-15 and
        // Final 2024-05-10 enable months 3 to 12 for 2022, 1 to 12 for 2023 and 1 to 5 for 2024.
        int monthStart = PeriodoPermitido.Inicial.Year < Ano ? 1 : PeriodoPermitido.Inicial.Month;
        int monthEnd = PeriodoPermitido.Final.Year > Ano ? 12 : PeriodoPermitido.Final.Month;

        var listaMeses = new List<MesItem>();
        for (int i = 1; i <= 12; i++)
        {
            bool habilitado = i >= monthStart && i <= monthEnd;
            string nomeMes = DateTimeHelpers.GetNomeMesAbreviado(i);
            bool selecionado = i == NumeroMesSelecionado && Ano == AnoMesSelecionado;
            listaMeses.Add(new MesItem
            {
                Numero = i,
                Nome = nomeMes,
                Habilitado = habilitado,
                Selecionado = selecionado
            });
        }

        Meses = new List<MesItem>(listaMeses);
    }

    private void RadioButtonMes_Checked(object sender, RoutedEventArgs e)
    {
        if (sender is not RadioButton radioMes) return;

        // The radio's Tag must hold a boxed int month from 1 to 12.
        int mesSelecionado = (int)radioMes.Tag;

        DateOnly primeiroDiaDoMesAtual = new(Ano, mesSelecionado, 1);
        // The last day is the next month's first day minus one day; e.g. February 2024 ends
        // 2024-02-29.
        DateOnly ultimoDiaDoMesAtual = primeiroDiaDoMesAtual.AddMonths(1).AddDays(-1);

        // Clamps into the allowed period; e.g. March 2022 with Inicial 2022-03-15 starts at
        // 2022-03-15.
        DateOnly inicial = primeiroDiaDoMesAtual < PeriodoPermitido.Inicial ? PeriodoPermitido.Inicial : primeiroDiaDoMesAtual;
        DateOnly final = ultimoDiaDoMesAtual > PeriodoPermitido.Final ? PeriodoPermitido.Final : ultimoDiaDoMesAtual;

        NumeroMesSelecionado = mesSelecionado;
        AnoMesSelecionado = Ano;

        string texto = $"{DateTimeHelpers.GetNomeMes(mesSelecionado)} {Ano}";

        DataSelecionadaAlterada?.Invoke(this, new DataAlteradaEventArgs(texto, inicial, final, (dataInicial, dataFinal) =>
        {
            // Steps back from the month of the current start; e.g. a start of 2024-03-10 gives
            // 2024-02-01 to 2024-02-29. No clamping happens here; PainelDatas.DataAnterior clamps.
            DateOnly primeiroDiaDoMesAnterior = new(dataInicial.Year, dataInicial.Month, 1);
            DateOnly primeiroDiaDoMesAnteriorAnterior = primeiroDiaDoMesAnterior.AddMonths(-1);
            DateOnly ultimoDiaDoMesAnterior = primeiroDiaDoMesAnterior.AddDays(-1);

            string texto = $"{DateTimeHelpers.GetNomeMes(primeiroDiaDoMesAnteriorAnterior.Month)} {primeiroDiaDoMesAnteriorAnterior.Year}";

            NumeroMesSelecionado = primeiroDiaDoMesAnteriorAnterior.Month;
            AnoMesSelecionado = primeiroDiaDoMesAnteriorAnterior.Year;
            // Moves Ano with the step, so the grid shows the year of the new month.
            Ano = primeiroDiaDoMesAnteriorAnterior.Year;
            CarregaListaMeses();

            return new RetornoMudancaData(primeiroDiaDoMesAnteriorAnterior, ultimoDiaDoMesAnterior, texto);

        }, (dataInicial, dataFinal) =>
        {
            // Steps forward from the month of the current start; e.g. a start of 2024-03-10 gives
            // 2024-04-01 to 2024-04-30.
            DateOnly primeiroDiaDoMesAtual = new(dataInicial.Year, dataInicial.Month, 1);
            DateOnly primeiroDiaDoMesSeguinte = primeiroDiaDoMesAtual.AddMonths(1);
            DateOnly ultimoDiaDoMesSeguinte = primeiroDiaDoMesSeguinte.AddMonths(1).AddDays(-1);

            string texto = $"{DateTimeHelpers.GetNomeMes(primeiroDiaDoMesSeguinte.Month)} {primeiroDiaDoMesSeguinte.Year}";

            NumeroMesSelecionado = primeiroDiaDoMesSeguinte.Month;
            AnoMesSelecionado = primeiroDiaDoMesSeguinte.Year;
            Ano = primeiroDiaDoMesSeguinte.Year;
            CarregaListaMeses();

            return new RetornoMudancaData(primeiroDiaDoMesSeguinte, ultimoDiaDoMesSeguinte, texto);
        }));
    }

    private void ButtonAnterior_Click(object sender, RoutedEventArgs e)
    {
        // Only changes Ano; the month list and the arrow flags change when OnAnoChanged runs.
        Ano--;
    }

    private void ButtonProximo_Click(object sender, RoutedEventArgs e)
    {
        Ano++;
    }

    /// <summary>
    /// For example, a period from 2022 to 2024 with Ano 2022 disables the previous arrow and
    /// enables the next arrow. Both flags are false without a period.
    /// </summary>
    public void BotoesHabilitados()
    {
        AnoAnteriorHabilitado = PeriodoPermitido is not null && Ano > PeriodoPermitido.Inicial.Year;
        ProximoAnoHabilitado = PeriodoPermitido is not null && Ano < PeriodoPermitido.Final.Year;
    }
}
