/*
 * Describes one sidebar table row: icon, title, formatted value and colour, optional tooltip text,
 * sort order, separator flag and click action. The two Possui properties are derived from those
 * fields.
 */
using System;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Controls.TabelaInformacoesSidebar
{
    public class TabelaItem
    {
        public ImageSource Icone { get; set; }
        public required string Titulo { get; set; }
        public string ValorFormatado { get; set; } = string.Empty;

        /// <summary>
        /// Looked up from the application's "Texto" resource, which must be a SolidColorBrush.
        /// </summary>
        public SolidColorBrush CorValor { get; set; } = (SolidColorBrush)Application.Current.FindResource("Texto");

        public string DescricaoTooltip { get; set; } = string.Empty;

        /// <summary>
        /// An empty or null description both mean no tooltip.
        /// </summary>
        public bool PossuiTooltip => !string.IsNullOrEmpty(DescricaoTooltip);

        public int? Ordem { get; set; }

        public bool Separador { get; set; } = false;

        public Action AcaoClick { get; set; }

        public bool PossuiAcaoClick => AcaoClick != null;

        public TabelaItem() { }
    }
}
