/*
 * Holds one usage record: a selection type and the seconds spent on it.
 */
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Services
{
    public class TipoTempo
    {
        public required eTipoSelecao Tipo { get; set; }
        public required int TempoEmSegundos { get; set; }
    }
}
