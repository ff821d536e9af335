/*
 * Loads the goals whose date range includes a given day and turns each one into a progress object,
 * reloading whenever Options is assigned, and offers buttons that open goal pages in new tabs.
 * Each load takes a number from a shared counter, and only the most recent load may write Metas,
 * PossuiMetas and MetasCarregadas, so overlapping loads cannot overwrite newer results. Goal
 * responses come from demonstration data, from the service using the session token, or are an
 * empty list when there is no token. The tab buttons raise AdicionarAba with a PaginaView for the
 * goals module.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using PropertyChanged;
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;
using ValraRen.Views.Pagina;
using ValraRen.Model;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using Serilog;
using ValraRen.Views.Controls.PopupSelecao;
using System;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Metas;

/// <summary>
/// Interação lógica para MetasControl.xaml
/// </summary>
[AddINotifyPropertyChangedInterface]
public partial class MetasControl : System.Windows.Controls.UserControl
{
    public static readonly DependencyProperty OptionsProperty =
        DependencyProperty.Register(
            nameof(Options),
            typeof(MetasOptions),
            typeof(MetasControl),
            new FrameworkPropertyMetadata(OnOptionsChanged));

    public MetasOptions Options
    {
        get => (MetasOptions)GetValue(OptionsProperty);
        set => SetValue(OptionsProperty, value);
    }
    
    public List<MetaAndamento>? Metas { get; private set; }
    public bool MetasCarregadas { get; private set; }
    public bool PossuiMetas { get; private set; }

    private int _cargaAtual;

    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    
    private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as MetasControl)?.OnOptionsChanged();
    }
    
    public MetasControl()
    {
        InitializeComponent();
    }

    /// <summary>
    /// This is async void because the property-change callback starts it; CarregaMetas catches
    /// errors from its own fetch and build steps.
    /// </summary>
    private async void OnOptionsChanged()
    {
        if (Options == null)
            return;

        await CarregaMetas(Options.Dia, Options.Database);
    }

    /// <summary>
    /// Example: load 1 starts, then load 2 starts and the counter becomes 2; when load 1 finishes,
    /// its carga of 1 no longer matches, so it changes neither Metas nor the loaded flag.
    /// </summary>
    private async Task CarregaMetas(DateOnly data, Database database)
    {
        // Stays false while loading. The finally block of the latest load sets it back to true
        // even when that load fails.
        var carga = ++_cargaAtual;
        MetasCarregadas = false;
        
        try
        {
            // Both bounds are inclusive, so a goal that starts or ends on the given day is kept.
            List<MetaResponse> metaResponses = (await GetAllMetaResponses())
                .Where(meta => data >= meta.DataInicio &&
                               data <= meta.DataFim)
                .ToList();

            // The parallelism limit is ceiling(ProcessorCount × 1.5); with 8 processors that is 8
            // × 0.75 × 2 = 12. The PLINQ lambdas only start tasks, and Task.WhenAll waits for
            // every one of them.
            var unsortedMetas = 

                await Task.WhenAll(
                    metaResponses.AsParallel().WithDegreeOfParallelism(Convert.ToInt32(Math.Ceiling(Environment.ProcessorCount * 0.75 * 2))).Select(async metaResponse =>
                    {
                        // If no factory is found for a response, the exception fails the whole
                        // Task.WhenAll, and the catch block below handles it.
                        var factory = await MetaAndamentoFactory.GetFactoryFromMetaResponse(metaResponse) 
                                      ?? throw new Exception("Factory de metas obrigatória");

                        // Task.Run moves the factory's computation off the calling thread.
                        return await Task.Run(() => factory.GetFromMetaResponse(
                            metaResponse,
                            database,
                            data));
                    }));

            // A newer load has started, so this result is out of date and is dropped.
            if (carga != _cargaAtual)
                return;

            // Sorting by the element itself uses MetaAndamento's default comparison.
            Metas = unsortedMetas
                .OrderBy(meta => meta).ToList();

            PossuiMetas = Metas.Count != 0;
        }
        catch (Exception ex)
        {
            // A failed load clears Metas only if it is still the latest load, and it leaves
            // PossuiMetas unchanged.
            if (carga == _cargaAtual)
                Metas = null;
            
            Log.Error(ex, "[Metas]: Erro");
        }
        finally
        {
            if (carga == _cargaAtual)
                MetasCarregadas = true;
        }
    }

    internal static async Task<IEnumerable<MetaResponse>> GetAllMetaResponses()
    {
        // Demonstration mode returns the demo goals without checking the token or calling the
        // service.
        if (SessionSettings.EhDemonstracao)
            return MetaServices.GetAllDemonstration();
        
        if (SessionSettings.Token == null)
            return new List<MetaResponse>();

        return await MetaServices.GetAll(SessionSettings.Token);
    }

    private void TodasAsMetas_Click(object sender, RoutedEventArgs e)
    {
        if (Options == null)
            return;

        var filtros = Options.Database.Filtros.ToList();

        // No configuration and no period are passed here, whereas CriarMeta_Click passes a one-day
        // period for the selected day.
        var paginaView = new PaginaView(eModulo.Metas, null, filtros, null);
        
        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
    }

    private void CriarMeta_Click(object sender, RoutedEventArgs e)
    {
        if (Options == null)
            return;

        var filtros = Options.Database.Filtros.ToList();
        var periodo = new Periodo(Options.Dia, Options.Dia);

        var paginaView = new PaginaView(eModulo.Metas, null, filtros, periodo);
        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
    }
}
