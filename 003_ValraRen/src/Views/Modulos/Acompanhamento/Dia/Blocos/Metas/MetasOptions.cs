/*
 * Holds the day and database for a day's goals block, both required at creation and unchangeable
 * afterwards.
 */
using System;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Metas
{
    public class MetasOptions
    {
        public required DateOnly Dia { get; init; }
        // Sector Database
        public required Database Database { get; init; }
    }
}
