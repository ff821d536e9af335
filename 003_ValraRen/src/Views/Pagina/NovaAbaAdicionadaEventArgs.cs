/*
 * Event data holding one IConteudoAba, stored unchecked as passed to the constructor and
 * reassignable by handlers.
 */
using System;
using ValraRen.Views.Controls.Abas;

namespace ValraRen.Views.Pagina
{
    public class NovaAbaAdicionadaEventArgs : EventArgs
    {
        public IConteudoAba Controle { get; set; }

        public NovaAbaAdicionadaEventArgs(IConteudoAba controle)
        {
            Controle = controle;
        }
    }
}
