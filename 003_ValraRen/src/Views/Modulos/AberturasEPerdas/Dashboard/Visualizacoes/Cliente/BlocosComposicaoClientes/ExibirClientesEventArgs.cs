/*
 * Event data carrying one eTipoAtividade value, set by the constructor; the init accessor also
 * lets an object initializer replace it.
 */
using System;
using ValraRen.Model;

namespace Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente.BlocosComposicaoClientes
{
    public class ExibirClientesEventArgs : EventArgs
    {
        public eTipoAtividade TipoAtividade { get; init; }

        public ExibirClientesEventArgs(eTipoAtividade tipoAtividade)
        {
            TipoAtividade = tipoAtividade;
        }
    }
}
