/*
 * WPF user control whose constructor only loads the layout defined in its XAML markup.
 */
namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.AvisoNenhumProduto
{
    public partial class AvisoNenhumProdutoControl : System.Windows.Controls.UserControl
    {
        public AvisoNenhumProdutoControl()
        {
            // Builds the control's content from its XAML; without this call the control shows
            // nothing.
            InitializeComponent();
        }
    }
}
