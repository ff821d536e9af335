/*
 * Holds two eTipoSelecao choices, one named Elemento and one Periodo, as this module's
 * configuration; both are set only in the constructor, since the setters are private.
 */
using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;

public class ConfiguracoesAberturaClientes : IConfiguracoesModulo
{
    public ConfiguracoesAberturaClientes(eTipoSelecao elemento, eTipoSelecao periodo)
    {
        Elemento = elemento;
        Periodo = periodo;
    }

    public eTipoSelecao Elemento { get; private set; }
    public eTipoSelecao Periodo { get; private set; }
}
