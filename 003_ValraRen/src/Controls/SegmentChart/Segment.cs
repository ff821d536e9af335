/*
 * Plain data holders for a segment chart. Segment carries a named, coloured integer value, and
 * BlocoGrafico adds a width percentage and an order position for each drawn block.
 */
using System.Windows.Media;

namespace ValraRen.Controls.SegmentChart
{
    public class Segment
    {
        public required string Nome { get; init; }
        public required Brush Cor { get; init; }
        public required int Valor { get; init; }
    };

    public class BlocoGrafico
    {
        public required string Nome { get; init; }
        public required int Valor { get; init; }
        public required Brush Cor { get; init; }
        public required float LarguraPercentual { get; init; }
        public required int Ordem { get; init; }
    }
}
