using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Views.Configuracoes.Menu
{
    public partial class MenuControl
    {
        /// <summary>
        /// The settings pages, in the order of eTipoPaginaPreferencias (and of eConfiguracoesAbaInicial,
        /// which SelecionarItem takes as an index).
        /// </summary>
        public static List<MenuItem> GetMenuItens() =>
        [
            new() { Texto = "Licença", TipoPagina = eTipoPaginaPreferencias.Licenca, Icone = Icone("IconeMenuClientes") },
            new() { Texto = "Banco de dados", TipoPagina = eTipoPaginaPreferencias.BancoDeDados, Icone = Icone("IconeMenuTabelaDinamica") },
            new() { Texto = "Preferências", TipoPagina = eTipoPaginaPreferencias.Preferencias, Icone = Icone("IconeMenuAnalise") },
            new() { Texto = "Suporte", TipoPagina = eTipoPaginaPreferencias.Suporte, Icone = Icone("IconeMenuAtendimentos") },
            new() { Texto = "Sobre", TipoPagina = eTipoPaginaPreferencias.Sobre, Icone = Icone("IconeMenuEvolucao") },
        ];

        private static ImageSource? Icone(string chave) => Application.Current?.TryFindResource(chave) as ImageSource;
    }
}

namespace ValraRen.Views.Configuracoes
{
    /// <summary>
    /// Visible when the chosen settings page is the one named by the parameter.
    /// </summary>
    public class PaginaConfiguracaoVisivelConverter : IValueConverter
    {
        public static readonly PaginaConfiguracaoVisivelConverter Instancia = new();

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) =>
            Equals(value, parameter) ? Visibility.Visible : Visibility.Collapsed;

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => Binding.DoNothing;
    }
}
