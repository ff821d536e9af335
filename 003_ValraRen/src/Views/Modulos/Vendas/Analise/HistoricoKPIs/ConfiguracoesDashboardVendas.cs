using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;

/// <summary>
/// Settings a DashboardVendas tab opens with: the indicator it shows first.
/// </summary>
public class ConfiguracoesDashboardVendas : IConfiguracoesModulo
{
    public eTipoSelecao TipoDashboard { get; init; }

    public ConfiguracoesDashboardVendas(eTipoSelecao tipoDashboard)
    {
        TipoDashboard = tipoDashboard;
    }
}
