/*
 * A dialog that offers a fixed list of predefined import layouts and puts the chosen one in
 * Retorno. Each option holds a factory rather than a built layout, so a new Importacao and
 * LayoutImportacao are created only when the user loads one.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Repositories;

namespace Cyreren.Integrador.Views.ConfigurarImportacao
{
    /// <summary>
    /// Lets the user pick one of the layouts of LayoutRepository. Retorno stays null when the
    /// window is closed without choosing.
    /// </summary>
    public partial class LayoutPredefinidoView : Window
    {
        /// <summary>
        /// Pairs a name with a factory that builds the layout on demand.
        /// </summary>
        public class OpcaoLayout
        {
            public OpcaoLayout(string nome, Func<LayoutPredefinido> criar)
            {
                Nome = nome;
                Criar = criar;
            }

            public string Nome { get; }

            public Func<LayoutPredefinido> Criar { get; }
        }

        public LayoutPredefinidoView()
        {
            // Set before InitializeComponent because Layouts raises no change notice. Only
            // "Legado" starts from GetImportacaoLegada, which has no header row; the others use
            // the Importacao defaults of a header row, normalisation and a comma separator.
            Layouts = new List<OpcaoLayout>
            {
                new OpcaoLayout("Padrão", () => Novo("Padrão", new Importacao(), LayoutRepository.GetLayoutPadrao())),
                new OpcaoLayout("Legado", () => Novo("Legado", Importacao.GetImportacaoLegada(), LayoutRepository.GetLayoutLegado())),
                new OpcaoLayout("Bling", () => Novo("Bling", new Importacao(), LayoutRepository.GetLayoutBling())),
                new OpcaoLayout("Omie", () => Novo("Omie", new Importacao(), LayoutRepository.GetLayoutOmie())),
            };

            InitializeComponent();
        }

        public List<OpcaoLayout> Layouts { get; }

        public LayoutPredefinido Retorno { get; private set; }

        private static LayoutPredefinido Novo(string nome, Importacao importacao, LayoutImportacao layout)
        {
            // Changes the Importacao passed in. Each factory passes a new instance, so no two
            // results share one.
            importacao.LayoutImportacao = layout;
            return new LayoutPredefinido { Nome = nome, Importacao = importacao };
        }

        private void BotaoCarregar_Click(object sender, RoutedEventArgs e)
        {
            // When there is no selection, the user is warned and the window stays open with
            // Retorno unchanged.
            if (!(ListLayouts.SelectedItem is OpcaoLayout opcao))
            {
                MessageBox.Show(this, "Selecione um layout.", "Layout predefinido", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // The layout is built only here, once for each load.
            Retorno = opcao.Criar();
            Close();
        }
    }
}
