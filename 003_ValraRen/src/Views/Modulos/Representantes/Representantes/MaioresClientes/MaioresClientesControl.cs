/*
 * Shows a client's top five clients by sales value as a ranking chart. Setting Options runs
 * RankingServices on a background task and replaces MaioresClientesGrafico, and the woven
 * property-change notification updates the view. The full-ranking button raises AbrirRelatorio so
 * the host can open the complete client ranking.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using PropertyChanged;
using ValraRen.Controls.Charts.RankingChart;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Desempenho.Ranking;

namespace ValraRen.Views.Modulos.Representantes.Representantes.MaioresClientes;

[AddINotifyPropertyChangedInterface]
public partial class MaioresClientesControl : UserControl
{
    public MaioresClientesControl()
    {
        InitializeComponent();
    }

    #region Dependency Properties

    /// <summary>
    /// Every change of Options goes through OnOptionsChanged, which rebuilds the chart list.
    /// </summary>
    public static readonly DependencyProperty OptionsProperty =
        DependencyProperty.Register(nameof(Options), typeof(ControleOptions), typeof(MaioresClientesControl), new FrameworkPropertyMetadata(default(ControleOptions), FrameworkPropertyMetadataOptions.None, OnOptionsChanged));

    public ControleOptions Options
    {
        get => (ControleOptions)GetValue(OptionsProperty);
        set => SetValue(OptionsProperty, value);
    }

    #endregion Dependency Properties

    #region Dependency Properties Setters

    private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as MaioresClientesControl)?.OnOptionsChanged();
    }

    #endregion Dependency Properties Setters

    #region Properties

    /// <summary>
    /// The list is replaced on each rebuild, never mutated, so assigning it raises the change
    /// notification. That assignment happens on a thread-pool thread.
    /// </summary>
    public List<RankingChartItem> MaioresClientesGrafico { get; private set; } = [];

    #endregion Properties

    #region Private Methods

    /// <summary>
    /// A null Options leaves the previous chart unchanged. The three inputs are read here, on the
    /// control's thread, because dependency property values must be read from the thread that owns
    /// the control.
    /// </summary>
    private async Task OnOptionsChanged()
    {
        if (Options == null) return;
        var database = Options.Database!;
        var vendas = Options.VendasDoRepresentante!;
        var vendasProdutos = Options.VendasProdutosDoRepresentante!;
        await Task.Run(() =>
        {
            var ranking = RankingServices.GetRanking(eTipoSelecao.Cliente, eTipoSelecao.Valor, database, vendas, vendasProdutos);
            // Take(5) keeps at most five entries, and a shorter ranking gives a shorter list. "C"
            // formats with the current culture, so 1234.5 becomes "R$ 1.234,50" under pt-BR.
            this.MaioresClientesGrafico = ranking.Take(5).Select((x, i) => new RankingChartItem
            {
                Texto = x.Item1.Nome,
                Valor = Convert.ToDouble(x.Item2),
                ValorFormatado = Convert.ToDecimal(x.Item2).ToString("C")
            }).ToList();
        });
    }

    #endregion Private Methods

    #region Events

    public event EventHandler<AbrirRelatorioEventArgs>? AbrirRelatorio;

    private void RankingCompleto_Click(object sender, RoutedEventArgs e)
    {
        // Asks for the Ranking module preset to clients ordered by value.
        AbrirRelatorio?.Invoke(sender, new AbrirRelatorioEventArgs(eModulo.Ranking, new ConfiguracoesModuloRanking(eTipoSelecao.Cliente, eTipoSelecao.Valor)));
    }

    #endregion Events
}
