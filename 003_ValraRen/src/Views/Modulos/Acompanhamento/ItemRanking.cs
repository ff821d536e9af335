/*
 * Holds one ranking entry: its type and that type's label, a name, a decimal value, a percentage
 * and an image.
 */
using Cyreren.Services.Model;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Acompanhamento
{
    /// <summary>
    /// Struct usado em gráfico com Ranking
    /// </summary>
    public struct ItemRanking
    {
        public eTipo Tipo { get; init; }

        public string DescricaoTipo { get; init; }

        public string Nome { get; init; }

        public decimal Valor { get; init; }

        /// <summary>
        /// Unlike the other properties, this one stays settable after construction.
        /// </summary>
        public decimal Percentual { get; set; }

        public ImageSource Imagem { get; init; }
    }
}
