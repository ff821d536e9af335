/*
 * Carries a navigation request: the target module, optional module settings, and whether to open
 * it in a new tab.
 */
using ValraRen.Model;
using System;

namespace ValraRen.Views.Modulos
{
    public class NavegarModuloEventArgs : EventArgs
    {
        public eModulo Modulo { get; private set; }

        public IConfiguracoesModulo? Configuracoes { get; private set; }

        public bool AbrirEmNovaAba { get; private set; }

        /// <summary>
        /// Only the three-argument constructor sets AbrirEmNovaAba; the other two leave it false.
        /// </summary>
        public NavegarModuloEventArgs(eModulo modulo) : this(modulo, null) { }

        public NavegarModuloEventArgs(eModulo modulo, IConfiguracoesModulo? configuracoes)
        {
            Modulo = modulo;
            Configuracoes = configuracoes;
        }

        public NavegarModuloEventArgs(eModulo modulo, IConfiguracoesModulo? configuracoes, bool abrirEmNovaAba)
        {
            Modulo = modulo;
            Configuracoes = configuracoes;
            AbrirEmNovaAba = abrirEmNovaAba;
        }
    }
}
