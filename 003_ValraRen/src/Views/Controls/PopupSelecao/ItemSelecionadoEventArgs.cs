/*
 * Carries the selection type chosen in the popup to the handler that stores it.
 */
namespace ValraRen.Views.Controls.PopupSelecao;

public class ItemSelecionadoEventArgs : EventArgs
{
    public ItemSelecionadoEventArgs(eTipoSelecao tipoRelatorio)
    {
        this.TipoRelatorioSelecionado = tipoRelatorio;
    }

    public eTipoSelecao TipoRelatorioSelecionado { get; private set; }
}
