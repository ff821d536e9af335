/*
 * Goal-control contract with a settable popup flag and events for deletion, editing and popup
 * closing. The closing event uses plain EventArgs.
 */
using ValraRen.Views.Modulos.Acompanhamento.Metas;

namespace Views.Modulos.Acompanhamento.Metas.Controls
{
    public interface IMetaCompletaControl
    {
        bool EhPopup { get; set; }

        event EventHandler<MetaExcluidaEventArgs>? MetaExcluida;
        event EventHandler<MetaEditarEventArgs>? MetaEditar;
        event EventHandler? PopupFechado;
    }
}
