/*
 * Event data for IndicadorClicado, carrying one eTipoSelecao value that the constructor sets and
 * that stays read-only afterwards.
 */
using System;
using ValraRen.Views.Controls.PopupSelecao;

namespace Controls.Indicadores
{
    public class IndicadorClicadoEventArgs : EventArgs
    {
        public eTipoSelecao IndicadorSelecionado { get; private set; }

        public IndicadorClicadoEventArgs(eTipoSelecao indicadorSelecionado)
        {
            IndicadorSelecionado = indicadorSelecionado;
        }
    }
}
