/*
 * Holds the data for one value block: image, title, a numeric value with its growth and format, a
 * list of items, a chart brush and a note. Every member is set once in an object initializer, and
 * all but Subtitulo must be supplied.
 */
using ValraRen.Views.Modulos.Representantes.ComparativoPerformance.BlocoValores;
using ValraRen.Model;
using System.Collections.Generic;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance
{
    public class BlocoValorDados
    {
        public required eTipoRanking TipoRanking { get; init; }
        public required ImageSource Imagem { get; init; }
        public required string Titulo { get; init; }
        /// <summary>
        /// Left unset, this is an empty string rather than null.
        /// </summary>
        public string Subtitulo { get; init; } = string.Empty;
        public required double Valor { get; init; }
        public required float Crescimento { get; init; }
        public required eFormatoValor FormatoValor { get; init; }
        /// <summary>
        /// Only the list reference is fixed after initialization; its items can still be added or
        /// removed.
        /// </summary>
        public required List<BlocoValorItem> Itens { get; init; }
        public required Brush CorGrafico { get; init; }
        public required string Observacao { get; init; }
    }
}
