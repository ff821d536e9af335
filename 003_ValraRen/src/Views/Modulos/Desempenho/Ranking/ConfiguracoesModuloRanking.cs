/*
 * Holds two settings for a module configuration, both of the PopupSelecao.eTipoSelecao enum; the
 * constructor sets them together and the public setters allow later changes.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Model;

namespace ValraRen.Views.Modulos.Desempenho.Ranking;

public class ConfiguracoesModuloRanking : IConfiguracoesModulo
{
    public Controls.PopupSelecao.eTipoSelecao TipoSelecao { get; set; }
    /// <summary>
    /// Uses the same enum type as TipoSelecao, so both properties accept the same set of values.
    /// </summary>
    public Controls.PopupSelecao.eTipoSelecao TipoValor { get; set; }

    public ConfiguracoesModuloRanking(Controls.PopupSelecao.eTipoSelecao tipoSelecao, Controls.PopupSelecao.eTipoSelecao tipoValor)
    {
        this.TipoSelecao = tipoSelecao;
        this.TipoValor = tipoValor;
    }
}
