/*
 * Holds static SkiaSharp color pairs for three chart series (new, lost, recovered); each array has
 * two colors.
 */
using SkiaSharp;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Movimentacao;

public static class Config
{
    public struct ChartColors
    {
        public static readonly SKColor[] Novos = [
            new SKColor(32, 191, 85),
            new SKColor(32, 191, 85)
        ];

        /// <summary>
        /// Unlike the other pairs, these two colors differ: red, then orange.
        /// </summary>
        public static readonly SKColor[] Perdidos = [
            new SKColor(255, 83, 83),
            new SKColor(255, 120, 83),
        ];

        public static readonly SKColor[] Recuperados = [
            new SKColor(123, 63, 223),
            new SKColor(123, 63, 223),
        ];
    }
}
