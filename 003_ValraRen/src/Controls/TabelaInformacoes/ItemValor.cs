/*
 * Holds one row of an information table: a title, a main and a secondary formatted value, a value
 * colour, an image and a first-row flag. An optional click action turns the row into a link.
 */
using System;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Controls.TabelaInformacoes
{
    public class ItemValor
    {
        public string Titulo { get; set; } = string.Empty;
        public string ValorFormatado { get; set; } = string.Empty;
        public string ValorSecundarioFormatado { get; set; } = string.Empty;

        /// <summary>
        /// Resolved from the running application's "Texto" resource when the item is created, so
        /// Application.Current must exist and the resource must be a SolidColorBrush, or
        /// construction fails.
        /// </summary>
        public SolidColorBrush CorValor { get; set; } = (SolidColorBrush)Application.Current.FindResource("Texto");

        public ImageSource Imagem { get; set; }
        public bool EhPrimeiro { get; set; }
        public Action AcaoClick;
        /// <summary>
        /// True as soon as any click action is assigned, including one set after construction.
        /// </summary>
        public bool PossuiLink => AcaoClick != null;

        public ItemValor() { }

        public ItemValor(string titulo, string valorFormatado, SolidColorBrush corValor, ImageSource imagem, bool ehPrimeiro)
        {
            Titulo = titulo;
            ValorFormatado = valorFormatado;
            CorValor = corValor;
            Imagem = imagem;
            EhPrimeiro = ehPrimeiro;
        }
    }
}
