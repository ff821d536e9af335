/*
 * Offers shortcut buttons that open other report modules. Each click handler does no navigation
 * itself. It raises AbrirRelatorio with a module value and, where the target needs one, a preset
 * configuration, and the subscriber opens the report.
 */
using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using System;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Representantes.Representantes.Atalhos;

public partial class AtalhosControl : UserControl
{
    public AtalhosControl()
    {
        InitializeComponent();
    }

    #region Event Handlers

    private void Mapa_Click(object sender, RoutedEventArgs e)
    {
        // The map and loss-risk shortcuts pass null, so the target module receives no preset
        // configuration.
        AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.MapaCurvaABC, null));
    }
    private void HistoricoVendas_Click(object sender, RoutedEventArgs e)
    {
        // Presets the sales-evolution report to month by value. The ranking handler below does the
        // same with product by value.
        ConfiguracoesEvolucaoVendas config = new(eTipoSelecao.Mes, eTipoSelecao.Valor);

        AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.EvolucaoDeVendas, config));
    }

    private void RankingProdutos_Click(object sender, RoutedEventArgs e)
    {
        ConfiguracoesModuloRanking relatorio = new(eTipoSelecao.Produto, eTipoSelecao.Valor);

        AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.Ranking, relatorio));
    }

    private void RiscoPerda_Click(object sender, RoutedEventArgs e)
    {
        AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.RiscoDePerda, null));
    }

    public event EventHandler<AbrirRelatorioEventArgs>? AbrirRelatorio;
    #endregion
}
