/*
 * Runs the wizard step that splits a goal among users. On load it fetches the users with the
 * session token, leaves out the logged-in user, and prefills each row from values already saved in
 * the request. Selecting a row copies that user's value into ValorDigitado. Editing ValorDigitado
 * parses the text back into the selected row and recomputes MetaTotal and its description. Both
 * navigation buttons write the total and the non-zero per-user values into MetaCreateRequest,
 * marking the goal as a value goal segmented by user.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using Cyreren.Services;
using Cyreren.Services.Model;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public partial class ValoresUsuariosView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        MetaCreateRequest _meta;
        VirtualDatabase.DataModel.Database _virtualDatabase;

        /// <summary>
        /// Null until Initialization completes after load.
        /// </summary>
        ObservableCollection<UsuarioMetaValor> usuarios;
        UsuarioMetaValor usuarioSelecionado;
        string valorDigitado;
        decimal metaTotal;
        string descricaoMetaTotal;
        bool periodoAnteriorVisivel;
        DateOnly periodoAnteriorInicial;
        DateOnly periodoAnteriorFinal;
        decimal periodoAnteriorValor;

        public eEtapa Etapa => eEtapa.ValoresUsuarios;

        public ObservableCollection<UsuarioMetaValor> Usuarios
        {
            get { return usuarios; }
            private set
            {
                if (Equals(usuarios, value)) return;
                usuarios = value;
                NotifyPropertyChanged(nameof(Usuarios));
            }
        }

        public UsuarioMetaValor UsuarioSelecionado
        {
            get { return usuarioSelecionado; }
            set
            {
                if (Equals(usuarioSelecionado, value)) return;
                usuarioSelecionado = value;
                // Runs before the notification. It refreshes ValorDigitado, which in turn writes
                // the parsed text back into the newly selected row.
                OnUsuarioSelecionadoChanged();
                NotifyPropertyChanged(nameof(UsuarioSelecionado));
            }
        }

        public string ValorDigitado
        {
            get { return valorDigitado; }
            set
            {
                if (string.Equals(valorDigitado, value, StringComparison.Ordinal)) return;
                valorDigitado = value;
                // Pushes the edited text into the selected user's value before bindings are told
                // about the change.
                OnValorDigitadoChanged();
                NotifyPropertyChanged(nameof(ValorDigitado));
            }
        }


        public decimal MetaTotal
        {
            get { return metaTotal; }
            private set
            {
                // ProximoHabilitado is derived from the total, so it is notified together with
                // MetaTotal.
                if (Equals(metaTotal, value)) return; metaTotal = value;
                NotifyPropertyChanged(nameof(ProximoHabilitado));
                NotifyPropertyChanged(nameof(MetaTotal));
            }
        }

        /// <summary>
        /// Advancing requires a non-zero sum; a single user with a value is enough.
        /// </summary>
        public bool ProximoHabilitado => MetaTotal != 0;

        public string DescricaoMetaTotal
        {
            get { return descricaoMetaTotal; }
            private set { if (string.Equals(descricaoMetaTotal, value, StringComparison.Ordinal)) return; descricaoMetaTotal = value; NotifyPropertyChanged(nameof(DescricaoMetaTotal)); }
        }

        public bool PeriodoAnteriorVisivel
        {
            get { return periodoAnteriorVisivel; }
            private set { if (periodoAnteriorVisivel == value) return; periodoAnteriorVisivel = value; NotifyPropertyChanged(nameof(PeriodoAnteriorVisivel)); }
        }

        public DateOnly PeriodoAnteriorInicial
        {
            get { return periodoAnteriorInicial; }
            private set { if (periodoAnteriorInicial == value) return; periodoAnteriorInicial = value; NotifyPropertyChanged(nameof(PeriodoAnteriorInicial)); }
        }

        public DateOnly PeriodoAnteriorFinal
        {
            get { return periodoAnteriorFinal; }
            private set { if (periodoAnteriorFinal == value) return; periodoAnteriorFinal = value; NotifyPropertyChanged(nameof(PeriodoAnteriorFinal)); }
        }

        public decimal PeriodoAnteriorValor
        {
            get { return periodoAnteriorValor; }
            private set { if (Equals(periodoAnteriorValor, value)) return; periodoAnteriorValor = value; NotifyPropertyChanged(nameof(PeriodoAnteriorValor)); }
        }

        public void OnValorDigitadoChanged()
        {
            // With no row selected the text goes nowhere; this is the case when
            // OnUsuarioSelecionadoChanged clears the field.
            if (UsuarioSelecionado == null) return;

            UsuarioSelecionado.Valor = GetValor(ValorDigitado);

            AtualizaMetaTotal();
        }

        void AtualizaMetaTotal()
        {
            // Recomputes the total over every row, not just the edited one, so it stays equal to
            // the sum of all values.
            MetaTotal = Usuarios.Sum(x => x.Valor);
            DescricaoMetaTotal = GetDescricaoMetaTotal();


            string GetDescricaoMetaTotal()
            {
                // Counts rows with a non-zero value: 1 gives "1 usuário com meta, valor total:",
                // and 3 gives "3 usuários com meta, valor total:".
                var total = Usuarios.Count(x => x.Valor != 0);
                return (total == 1 ? "1 usuário" : $"{total} usuários") + " com meta, valor total:";
            }
        }
        public void OnUsuarioSelecionadoChanged()
        {
            // Clearing the selection empties the text box, which does not touch any row because of
            // the null check in OnValorDigitadoChanged.
            if (UsuarioSelecionado == null)
            {
                ValorDigitado = "";
                return;
            }

            // Loads the selected user's stored value into the editor as text, with any "."
            // characters removed.
            ValorDigitado = UsuarioSelecionado.Valor.ToString().Replace(".", "");

            SelecionaCampoValor();
            AtualizaTamanhoColunaTabela();
            AtualizaPeriodoAnterior();


            void SelecionaCampoValor()
            {
                ValorTextbox.Focus();
                ValorTextbox.SelectAll();
            }
            void AtualizaTamanhoColunaTabela()
            {
                // Sets the first column's width to 0, forces a layout pass, then restores star
                // width, so the column is measured again after the selection changes.
                DataGridValores.Columns[0].Width = 0;
                DataGridValores.UpdateLayout();
                DataGridValores.Columns[0].Width = new DataGridLength(1, DataGridLengthUnitType.Star);
            }
            void AtualizaPeriodoAnterior()
            {
                if (!PeriodoAnteriorVisivel) { return; }
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler EtapaAnteriorInvocada;
        public event EventHandler ProximaEtapaInvocada;

        public ValoresUsuariosView(MetaCreateRequest meta, VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _meta = meta;
            _virtualDatabase = virtualDatabase;

            InitializeComponent();

        }

        async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Totals are computed only after the users, with their prefilled values, have been
            // loaded.
            await Initialization();
            AtualizaMetaTotal();
        }

        void AtualizarMeta()
        {
            _meta.Valor = MetaTotal;

            // Only users with a non-zero value become items, so clearing a user's value removes
            // that user from the request.
            _meta.ValoresUsuarios = Usuarios.Where(item => item.Valor != 0)
                                            .Select(item => new MetaUsuarioItemCreateRequest
                                            {
                                                UsuarioClienteID = item.Usuario.ID,
                                                Valor = item.Valor
                                            }).ToList();

            _meta.Tipo = eTipoMeta.Valor;
            _meta.Segmentacao = eSegmentacaoMeta.PorUsuario;
        }
        void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            AtualizarMeta();
            EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
        }

        void BotaoAvancar_Click(object sender, RoutedEventArgs e)
        {
            // When exactly one user has a value, the user must confirm; answering No returns
            // before anything is written to the request.
            if (Usuarios.Count(x => x.Valor != 0) == 1 &&
                (MessageBox.Show("Você preencheu meta para apenas um usuário, recomendamos preencher para mais usuários.\n\nDeseja continuar assim mesmo?", "Meta única", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No))
            {
                return;
            }

            AtualizarMeta();
            ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
        }
        /// <summary>
        /// Blank or unparseable text counts as 0, so a bad entry clears that user's share instead
        /// of throwing; "12,5" becomes 12.5.
        /// </summary>
        decimal GetValor(string valorDigitado)
        {
            if (string.IsNullOrWhiteSpace(valorDigitado)) return 0;

            if (!decimal.TryParse(valorDigitado.Replace(",", "."), NumberStyles.Number, new CultureInfo("en-US"), out decimal valorDouble))
            {
                return 0;
            }

            return valorDouble;
        }

        async Task Initialization()
        {
            // Both the token and the current user are required before the service call and the
            // filter below.
            ArgumentNullExceptionExtensions.ThrowIfNull(SessionSettings.Token, SessionSettings.Usuario);

            var usuarios = await CRMServices.GetAllUsuariosAsync(SessionSettings.Token);

            // Each user starts with the value already stored for them in the request, or 0, so
            // values survive leaving this step and coming back.
            Usuarios = new ObservableCollection<UsuarioMetaValor>(usuarios.Where(x => x.ID != SessionSettings.Usuario.Id).OrderBy(x => x.Nome).Select(x => new UsuarioMetaValor
            {
                Usuario = x,
                Nome = x.Nome,
                Valor = _meta.ValoresUsuarios?.FirstOrDefault(y => y.UsuarioClienteID == x.ID)?.Valor ?? 0
            }));
        }

        protected void NotifyPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
