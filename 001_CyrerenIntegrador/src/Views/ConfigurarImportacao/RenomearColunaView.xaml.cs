/*
 * A dialog that edits the singular name, plural name and gender of a Tipo and returns them as a
 * ColunaNome in Retorno. The Tipo passed in is only read, never changed. Saving requires both
 * names to be non-blank.
 */
using System.ComponentModel;
using System.Windows;
using Cyreren.Core.Model;
using Cyreren.Integrador.Model;

namespace Cyreren.Integrador.Views.ConfigurarImportacao
{
    /// <summary>
    /// Asks for the singular, plural and gender under which a dimension is shown. Retorno stays
    /// null when the window is closed without saving.
    /// </summary>
    public partial class RenomearColunaView : Window, INotifyPropertyChanged
    {
        public RenomearColunaView(Tipo tipo)
        {
            InitializeComponent();

            NomeSingular = tipo.DescricaoSingular;
            NomePlural = tipo.DescricaoPlural;
            // Any gender other than Masculino starts as Feminino.
            Masculino = tipo.Genero == eGenero.Masculino;
            Feminino = !Masculino;
        }

        public string NomeSingular { get; set; }

        public string NomePlural { get; set; }

        public bool Masculino { get; set; }

        public bool Feminino { get; set; }

        public ColunaNome Retorno { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        private void BotaoSalvar_Click(object sender, RoutedEventArgs e)
        {
            // A blank name warns the user and keeps the window open, with Retorno still null.
            if (string.IsNullOrWhiteSpace(NomeSingular) || string.IsNullOrWhiteSpace(NomePlural))
            {
                MessageBox.Show(this, "Informe o nome no singular e no plural.", "Renomear", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Both names are trimmed. Masculino alone decides the gender, so Feminino is not read
            // here.
            Retorno = new ColunaNome(NomeSingular.Trim(), NomePlural.Trim(), Masculino ? eGenero.Masculino : eGenero.Feminino);
            Close();
        }
    }
}
