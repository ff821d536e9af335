/*
 * Event data carrying client IDs; the constructor keeps the caller's array itself, not a copy.
 */
using System;

namespace Views.Modulos.AberturasEPerdas.TotalAberturas
{
    public class ClientesSelecionadosEventArgs : EventArgs
    {
        public int[] ClientesIDs { get; init; }

        public ClientesSelecionadosEventArgs(int[] clientesIDs)
        {
            ClientesIDs = clientesIDs;
        }
    }
}
