/*
 * Groups a list of Indicador items under one category string, with both values set only at
 * initialization.
 */
using System.Collections.Generic;
using ValraRen.Views.Modulos.Acompanhamento;

namespace Controls.Indicadores
{
    public class IndicadorCategoria
    {
        public string Categoria { get; init; }
        public List<Indicador> Indicadores { get; init; }
    }
}
