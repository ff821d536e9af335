/*
 * Event data that carries one tab content object, set in the constructor and read-only from
 * outside.
 */
using ValraRen.Views.Controls.Abas;
using System;

namespace ValraRen.Views.Modulos {
    public class AdicionarAbaEventArgs : EventArgs {
        public IConteudoAba ConteudoAba { get; private set; }

        public AdicionarAbaEventArgs(IConteudoAba conteudoAba) {
            ConteudoAba = conteudoAba;
        }
    }
}
