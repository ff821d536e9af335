using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas;

/// <summary>
/// Settings an EvolucaoDeVendas tab opens with: the period grouping and the measure shown.
/// </summary>
public class ConfiguracoesEvolucaoVendas : IConfiguracoesModulo
{
    public eTipoSelecao TipoPeriodo { get; init; }
    public eTipoSelecao TipoValor { get; init; }

    public ConfiguracoesEvolucaoVendas(eTipoSelecao tipoPeriodo, eTipoSelecao tipoValor)
    {
        TipoPeriodo = tipoPeriodo;
        TipoValor = tipoValor;
    }
}
