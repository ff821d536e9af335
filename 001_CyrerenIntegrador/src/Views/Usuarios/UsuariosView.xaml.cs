/*
 * A window with two tabs, one for user registration and one for usage statistics. Each tab's view
 * is built the first time its tab is selected and is then kept. The tab flags' setters react only
 * to a real change of value and route to TrocaTela. The connection string, license and token are
 * held only so that they can be passed to the child views when those are created.
 */
using Cyreren.Core.Licenciamento;
using System;
using System.ComponentModel;
using System.Windows;

namespace Cyreren.Integrador.Views.Usuarios
{
    public partial class UsuariosView : Window, INotifyPropertyChanged
    {
        private readonly string _stringConexao;
        private readonly Licenca _licenca;
        private readonly string _token;

        public event PropertyChangedEventHandler PropertyChanged;

        #region Propriedades
        /// <summary>
        /// Starts as true so that the constructor's call to TrocaTela builds the registration view
        /// at once.
        /// </summary>
        private bool _abaUsuariosSelecionada = true;
        public bool AbaUsuariosSelecionada
        {
            get { return _abaUsuariosSelecionada; }
            set
            {
                if (_abaUsuariosSelecionada == value)
                    return;
                _abaUsuariosSelecionada = value;
                OnAbaUsuariosSelecionadaChanged();
            }
        }

        private bool _abaEstatisticasSelecionada;
        public bool AbaEstatisticasSelecionada
        {
            get { return _abaEstatisticasSelecionada; }
            set
            {
                if (_abaEstatisticasSelecionada == value)
                    return;
                _abaEstatisticasSelecionada = value;
                OnAbaEstatisticasSelecionadaChanged();
            }
        }

        /// <summary>
        /// Created at most once. TrocaTela builds it only while this is null, and the setter is
        /// private.
        /// </summary>
        private CadastroUsuariosView _telaCadastro;
        public CadastroUsuariosView TelaCadastro
        {
            get { return _telaCadastro; }
            private set
            {
                if (Equals(_telaCadastro, value))
                    return;
                _telaCadastro = value;
            }
        }

        /// <summary>
        /// Created on the first switch to the statistics tab. Its own Loaded handler then runs the
        /// first query.
        /// </summary>
        private EstatisticasView _telaEstatisticas;
        public EstatisticasView TelaEstatisticas
        {
            get { return _telaEstatisticas; }
            set
            {
                if (Equals(_telaEstatisticas, value))
                    return;
                _telaEstatisticas = value;
            }
        }


        public void OnAbaUsuariosSelecionadaChanged()
        {
            TrocaTela();
        }

        public void OnAbaEstatisticasSelecionadaChanged()
        {
            TrocaTela();
        }

        public void OnTelaAtualChanged()
        {
            Console.WriteLine(@"Tela trocada");
        }
        #endregion

        public UsuariosView(string stringConexao, Licenca licenca, string token)
        {
            InitializeComponent();

            _stringConexao = stringConexao;
            _licenca = licenca;
            _token = token;

            // Must run after the fields are assigned, because the child view constructors receive
            // them.
            TrocaTela();
        }

        private void TrocaTela()
        {
            // Only one view is built per call. If both flags are true and neither view exists, the
            // first call builds only the registration view. The next call skips that branch,
            // because TelaCadastro is no longer null, and builds the statistics view.
            if (AbaUsuariosSelecionada && TelaCadastro is null)
            {
                TelaCadastro = new CadastroUsuariosView(_stringConexao, _licenca, _token);
            }
            else if (AbaEstatisticasSelecionada && TelaEstatisticas is null)
            {
                TelaEstatisticas = new EstatisticasView(_token);
            }
        }
    }
}
