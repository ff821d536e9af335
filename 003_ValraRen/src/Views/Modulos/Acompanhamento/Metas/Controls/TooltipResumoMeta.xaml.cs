/*
 * Code-behind for a tooltip control whose constructor only loads its XAML-defined content.
 */
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Controls
{
    public partial class TooltipResumoMeta : UserControl
    {
        public TooltipResumoMeta() {
			InitializeComponent(); 
        }
    }
}
