/*
 * Holds the license, token, plan user limit and connection string provider passed to Inicializa.
 * The manage button opens UsuariosView with them. The connection string is fetched only when the
 * button is clicked, so the provider's current choice is used.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Cyreren.Core.Licenciamento;
using Cyreren.Core.Model;
using Cyreren.Integrador.Helpers.Extensions;

namespace Cyreren.Integrador.Views.Usuarios
{
    public enum TipoAcessoADadosSupervisor
    {
        AcessoCompleto,
        AcessoRestrito
    }

    /// <summary>
    /// Users tab of the main window: the plan's user limit and the way into UsuariosView (users
    /// and usage statistics), which needs the chosen database for the dimension names.
    /// </summary>
    public partial class UC_Usuarios : UserControl, INotifyPropertyChanged
    {
        private Licenca _licenca;
        private Func<string> _getStringConexao;

        public UC_Usuarios()
        {
            InitializeComponent();
        }

        public string Token { get; private set; }

        public int LimiteUsuarios { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Must run before the manage button is clicked, because the click calls the delegate
        /// stored here. LimiteUsuarios is copied from the client record once, at this point.
        /// </summary>
        public void Inicializa(ClienteCRM cliente, Licenca licenca, string token, Func<string> getStringConexao)
        {
            _licenca = licenca;
            _getStringConexao = getStringConexao;
            Token = token;
            LimiteUsuarios = cliente.Usuarios;
        }

        private void BotaoGerenciar_Click(object sender, RoutedEventArgs e)
        {
            var janela = Window.GetWindow(this);
            // If the provider throws, its message is shown as a warning over the owning window and
            // no dialog opens.
            string stringConexao;
            try
            {
                stringConexao = _getStringConexao();
            }
            catch (Exception ex)
            {
                MessageBox.Show(janela, ex.Message, "Usuários", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            new UsuariosView(stringConexao, _licenca, Token).ShowDialog(janela);
        }
    }
}
