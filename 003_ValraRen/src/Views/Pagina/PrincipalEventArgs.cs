/*
 * Two EventArgs types each carry one settable string, a new title or a new tooltip, which is set
 * through the constructor.
 */
using System;

namespace ValraRen.Views.Pagina {
    public class TituloAlteradoEventArgs : EventArgs {
        public string NovoTitulo { get; set; }

        public TituloAlteradoEventArgs(string novoTitulo) {
            NovoTitulo = novoTitulo;
        }
    }

    public class TooltipAlteradoEventArgs : EventArgs {
        public string Tooltip { get; set; }

        public TooltipAlteradoEventArgs(string novoTooltip) {
            Tooltip = novoTooltip;
        }
    }
}
