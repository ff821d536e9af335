/*
 * Holds one event: its type, a description and the local time at which the object was constructed.
 */
using System.Data.SQLite;
using System;

namespace Cyreren.Core.Telemetria
{
    public class Evento
    {
        public eTipoEvento TipoEvento { get; set; }
        public DateTime Data { get; set; }
        public string Descricao { get; set; }


        public Evento(eTipoEvento tipo, string descricao = "")
        {
            TipoEvento = tipo;
            Data = DateTime.Now;
            Descricao = descricao;
        }


    }
}
