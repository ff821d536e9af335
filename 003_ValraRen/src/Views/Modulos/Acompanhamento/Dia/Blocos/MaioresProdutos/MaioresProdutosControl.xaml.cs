/*
 * Builds product-ranking parameters from one day's product sales whenever Options is assigned, and
 * lets the user open a full ranking page in a new tab. The static change callback hands off to the
 * instance method, which ignores null options and replaces RankingProdutos with one built from the
 * options' database and sales list. The button handler builds a product ranking page using the
 * database's current filters and a one-day period, then raises AdicionarAba so a listener can add
 * the tab.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using PropertyChanged;
using ValraRen.VirtualDatabase.DataModel;
using Views.Modulos.Acompanhamento.Controls.RankingProdutos;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using ValraRen.Views.Pagina;
using ValraRen.Model;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.MaioresProdutos;

/// <summary>
/// Interação lógica para MaioresProdutosControl.xaml
/// </summary>
[AddINotifyPropertyChangedInterface]
public partial class MaioresProdutosControl : UserControl
{
    public static readonly DependencyProperty OptionsProperty =
        DependencyProperty.Register(
            nameof(Options),
            typeof(MaioresProdutosOptions),
            typeof(MaioresProdutosControl),
            new FrameworkPropertyMetadata(OnOptionsChanged));

    public MaioresProdutosOptions Options
    {
        get => (MaioresProdutosOptions)GetValue(OptionsProperty);
        set => SetValue(OptionsProperty, value);
    }
    
    public RankingProdutosParams RankingProdutos { get; private set; }

    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    
    /// <summary>
    /// Property metadata callbacks must be static, so this one casts the sender and forwards to the
    /// instance method.
    /// </summary>
    private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as MaioresProdutosControl)?.OnOptionsChanged();
    }
    
    public MaioresProdutosControl()
    {
        InitializeComponent();
    }
    
    private void OnOptionsChanged()
    {
        if (Options == null)
            return;

        LoadRankingProdutos(Options.VendasProdutosDia, Options.Database);
    }

    private void LoadRankingProdutos(List<VendaProduto> vendasProdutosDia, Database database)
    {
        RankingProdutos = new RankingProdutosParams(database, vendasProdutosDia);
    }

    private void RankingCompleto_Click(object sender, RoutedEventArgs e)
    {
        if (Options == null)
            return;

        // ToList gives the new page its own list of the current filters.
        var filtros = Options.Database.Filtros.ToList();
        var configuracaoModulo = new ConfiguracoesModuloRanking(eTipoSelecao.Produto, eTipoSelecao.Valor);
        // Start and end are both Options.Data, so the ranking covers only that day.
        var periodo = new Periodo(Options.Data, Options.Data);

        var paginaView = new PaginaView(eModulo.Ranking, configuracaoModulo, filtros, periodo);
        // With no subscriber to AdicionarAba the click has no effect.
        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
    }
}
