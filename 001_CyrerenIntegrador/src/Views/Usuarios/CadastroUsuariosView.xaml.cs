/*
 * WPF screen for managing a licensed client's users through the remote API, with the bound
 * properties acting as the edit buffer for one user at a time. Window_Loaded fetches the client
 * record and the user list, then blanks the form and reads custom column names and license limits.
 * Picking a list entry fills the buffer via CarregaUsuarioAsync; saving validates it and either
 * creates (ID 0) or updates, then blanks the form and reloads the list. Usuarios must be loaded
 * before LimpaUsuario runs, because LimpaUsuario builds the team candidates from it. Property
 * notifications come from the PropertyChanged library rather than hand-written setters.
 */
using PropertyChanged;
using Cyreren.Core.API;
using Cyreren.Core.Licenciamento;
using Cyreren.Core.Model;
using Cyreren.Integrador.Helpers.Extensions;
using Cyreren.Integrador.Services;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Policy;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Cyreren.Integrador.Views.Usuarios
{
    public partial class CadastroUsuariosView : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Set only by Window_Loaded; CarregaPermissoesLicenca, SalvaDadosAsync and
        /// BtnAdicionar_Click dereference it, so they depend on a successful load.
        /// </summary>
        private Cliente _cliente;
        /// <summary>
        /// Passed to Tipo.RetornaTipos and frmEditarPermissoes to read column type definitions.
        /// </summary>
        private readonly string _stringConexao;
        private readonly Licenca _licenca;

        /// <summary>
        /// Sent with every API and email call made by this view.
        /// </summary>
        public string Token { get; private set; }

        /// <summary>
        /// Starts true so the screen shows as loading until Window_Loaded finishes.
        /// </summary>
        public bool Carregando { get; set; } = true;

        public bool Salvando { get; set; }

        public int LimiteUsuarios { get; set; }

        /// <summary>
        /// Counts every loaded user, or 0 before the list arrives; with LimiteUsuarios 5 and 5
        /// users, BtnAdicionar_Click opens the purchase dialog instead of a blank form.
        /// </summary>
        public int NumeroUsuarios => Usuarios != null ? Usuarios.Count : 0;

        public bool PermiteUsuarios { get; set; }

        public bool EhUsuarioAdministrador => Perfil == eUsuarioClientePerfil.Administrador;

        public bool EhUsuarioSupervisor => Perfil == eUsuarioClientePerfil.Supervisor;

        public bool EhUsuarioComum => Perfil == eUsuarioClientePerfil.Comum;

        /// <summary>
        /// Administrators see neither the value-access nor the sharing options; both flags follow
        /// Perfil alone.
        /// </summary>
        public bool AcessoAValoresVisivel => Perfil != eUsuarioClientePerfil.Administrador;

        public bool CompartilhamentoVisivel => Perfil != eUsuarioClientePerfil.Administrador;

        /// <summary>
        /// True only when the license disallows logins and the edited profile is Comum.
        /// </summary>
        public bool AvisoPlanoIndustria => !PermiteUsuarios && Perfil == eUsuarioClientePerfil.Comum;

        public bool EnviandoEmail { get; private set; }

        public bool UsuarioCarregado { get; private set; }

        /// <summary>
        /// ID 0 marks the buffer as a new user: LimpaUsuario sets 0 and DrawUsuario sets the server
        /// ID.
        /// </summary>
        public bool UsuarioNovo => ID == 0;

        public int ID { get; set; }

        public string Nome { get; set; }

        public string Cargo { get; set; }

        public string Email { get; set; }

        public string Senha { get; set; }

        public eUsuarioClientePerfil Perfil { get; set; }

        public bool AcessoCompletoAosDados { get; set; }

        public bool PermiteExportar { get; set; }

        public bool AcessaValor { get; set; }

        public bool AcessaRentabilidade { get; set; }

        public bool AcessaValorAdicional1 { get; set; }

        public bool AcessaValorAdicional2 { get; set; }

        public bool AcessaValorAdicional3 { get; set; }

        public bool AcessaValorAdicional4 { get; set; }

        public bool AcessaValorAdicional5 { get; set; }

        /// <summary>
        /// Team as returned by the server for the selected user; CarregaEquipe reads it to pre-tick
        /// ListaEquipe.
        /// </summary>
        public List<UsuarioCliente> Equipe { get; private set; }

        public DateTime? UltimoAcesso { get; private set; }

        /// <summary>
        /// Empty text when no access date was returned.
        /// </summary>
        public string DescricaoUltimoAcesso => UltimoAcesso.HasValue ? UltimoAcesso.Value.GetEllapsedTimeDescription().ToLower() : "";
        public bool PossuiAcesso => UltimoAcesso.HasValue;

        /// <summary>
        /// False while the last-access request for the selected user is in flight.
        /// </summary>
        public bool UltimoAcessoCarregado { get; private set; }

        /// <summary>
        /// Whole user list sorted by Login, replaced by each CarregaListaUsuariosAsync.
        /// </summary>
        public List<UsuarioCliente> Usuarios { get; private set; }

        /// <summary>
        /// Default collection view of the current Usuarios list; each reload assigns a new list and
        /// so a new view.
        /// </summary>
        public ICollectionView UsuariosFiltrados { get; set; }

        /// <summary>
        /// By the PropertyChanged library's naming convention, this runs after each new
        /// FiltroUsuarios value is assigned.
        /// </summary>
        public void OnFiltroUsuariosChanged()
        {
            FiltrosAlterados();
        }

        public string FiltroUsuarios { get; set; }

        /// <summary>
        /// One entry per active, filterable Tipo, ordered by DescricaoPlural, holding the values
        /// allowed for that type.
        /// </summary>
        public ObservableCollection<TipoPermissao> TiposPermissoes { get; set; }

        /// <summary>
        /// Flat permission rows; the int Tipo of a row matches (int)Tipo.TipoColuna.
        /// </summary>
        public List<UsuarioClientePermissaoResponse> Permissoes { get; set; } = new List<UsuarioClientePermissaoResponse>();

        /// <summary>
        /// Comum users offered as team members, each with a Selecionado flag; a supervisor's team
        /// is saved from the ticked entries.
        /// </summary>
        public ObservableCollection<EquipeUsuario> ListaEquipe { get; private set; }

        public string NomeValor1 { get; private set; }

        public string NomeValor2 { get; private set; }

        public string NomeValor3 { get; private set; }

        public string NomeValor4 { get; private set; }

        public string NomeValor5 { get; private set; }

        public bool Valor1Visivel { get; private set; }
        public bool Valor2Visivel { get; private set; }
        public bool Valor3Visivel { get; private set; }
        public bool Valor4Visivel { get; private set; }
        public bool Valor5Visivel { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Construtor da view de cadastro de usuários
        /// </summary>
        public CadastroUsuariosView(string stringConexao, Licenca licenca, string token)
        {
            //Inicializa os componentes (telas) da inteface
            InitializeComponent();

            _stringConexao = stringConexao;
            _licenca = licenca;
            Token = token;
        }

        /// <summary>
        /// Order matters: the list must exist before LimpaUsuario, and _cliente before
        /// CarregaPermissoesLicenca.
        /// </summary>
        private async void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // A null client is turned into an exception, so it ends in the same error message
                // as a network failure.
                _cliente = await Cliente.GetClienteAsync(_licenca.Chave, Token) ?? throw new Exception("Não foi possível carregar informações de licença.");

                await CarregaListaUsuariosAsync();

                // Leaves the form blank with UsuarioCarregado false, so saving is refused until a
                // user is picked or Adicionar is clicked.
                LimpaUsuario();

                CarregaNomesCustomizados();

                CarregaPermissoesLicenca();

                Carregando = false;

                Serilog.Log.Information("[Cadastro de usuários]: Iniciado");
            }
            catch (Exception ex)
            {
                // As an async void handler, it must catch here; an exception that escaped would
                // not reach any caller.
                Serilog.Log.Error(ex, "[Cadastro de usuários]: Erro");

                MessageBox.Show("Desculpe, houve um erro ao carregar o cadastro de usuários.\n\nVerifique sua conexão com a internet.", "Erro", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        private void CarregaPermissoesLicenca()
        {
            // Copies the contracted user limit and the login permission from the license record.
            LimiteUsuarios = _cliente.Usuarios;

            PermiteUsuarios = _cliente.PermiteLogins;
        }


        /// <summary>
        /// Rethrows on failure so each caller decides how to report it.
        /// </summary>
        public async Task CarregaListaUsuariosAsync()
        {
            try
            {
                // This client is only checked for existence; _cliente is not replaced.
                var cliente = await Cliente.GetClienteAsync(_licenca.Chave, Token);

                if (cliente == null)
                {
                    throw new Exception("Cliente não encontrado");
                }

                var lista = await UsuarioCliente.GetAll(Token);

                // Sorted with the default string comparer on Login.
                Usuarios = lista.OrderBy(x => x.Login).ToList();

                UsuariosFiltrados = CollectionViewSource.GetDefaultView(Usuarios);

                Serilog.Log.Information("[Carregar lista de usuários]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Carregar lista de usuários]: Erro");
                throw;
            }
        }

        private async void BtnSalvar_Click(object sender, RoutedEventArgs e)
        {
            // Captured before saving because LimpaUsuario clears Email, and the log and messages
            // below still need it.
            var email = Email;

            try
            {
                Salvando = true;

                await SalvaUsuarioAsync();

                LimpaUsuario();

                await CarregaListaUsuariosAsync();

                Serilog.Log.Information("[Salvar usuário]: Usuário " + email + " salvo com sucesso");
            }
            catch (MissingFieldException ex)
            {
                MessageBox.Show("Não foi possível salvar o usuário " + email + ": " + ex.Message + ".", "Erro ao salvar", MessageBoxButton.OK, MessageBoxImage.Exclamation);

                Serilog.Log.Warning(ex, "[Salvar usuário]: Erro");
            }
            catch (Exception ex)
            {
                MessageBox.Show("Não foi possível salvar o usuário " + email + ".\n\n" + ex.Message + ".", "Erro ao salvar", MessageBoxButton.OK, MessageBoxImage.Exclamation);

                Serilog.Log.Error(ex, "[Salvar usuário]: Erro");
            }
            finally
            {
                // Also reset by SalvaUsuarioAsync before its dialogs; resetting here covers the
                // failure paths.
                Salvando = false;
            }
        }

        /// <summary>
        /// Also fires when BtnAdicionar_Click clears the selection; SelectedIndex -1 then returns
        /// early, and the finally still clears Carregando.
        /// </summary>
        private async void ListUsuarios_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Carregando = true;

            try
            {
                var listbox = sender as ListBox;

                if (listbox == null)
                {
                    return;
                }

                if (listbox.SelectedIndex < 0)
                {
                    return;
                }

                // The list's SelectedValue must convert to the user ID.
                var usuarioClienteID = Convert.ToInt32(listbox.SelectedValue);

                await CarregaUsuarioAsync(usuarioClienteID);

                // Cleared before the last-access request so the form is usable while that slower
                // call runs.
                Carregando = false;

                // A failure here is only logged; the user stays loaded and the date stays empty.
                try
                {
                    UltimoAcessoCarregado = false;

                    // Uses the Email just set by DrawUsuario inside CarregaUsuarioAsync.
                    UltimoAcesso = await UsuarioCliente.GetUltimoAcesso(usuarioClienteID, Email, Token);
                }
                catch (Exception ex)
                {
                    Serilog.Log.Error(ex, "[Carregar usuário]: Erro ao carregar data de último acesso");
                }
                finally
                {
                    UltimoAcessoCarregado = true;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Não foi possível carregar o usuário atual. Verifique sua conexão à internet e tente novamente.", "Erro ao carregar usuário.", MessageBoxButton.OK, MessageBoxImage.Hand);
                Serilog.Log.Error(ex, "Erro ao carregar usuário");
            }
            finally
            {
                Carregando = false;
            }
        }

        /// <summary>
        /// DrawUsuario must precede CarregaEquipe (which reads Equipe), and Permissoes must be set
        /// before CarregaFiltrosPadrao (which groups it).
        /// </summary>
        private async Task CarregaUsuarioAsync(int usuarioClienteID)
        {
            try
            {
                // A null user becomes an exception, which the rethrow below passes to
                // ListUsuarios_SelectionChanged for the error message.
                var usuario = await UsuarioCliente.Get(usuarioClienteID, Token) ?? throw new Exception();

                DrawUsuario(usuario);

                // Server permissions arrive grouped; SelectMany flattens them into one list, and
                // null becomes an empty list.
                Permissoes = usuario.Permissoes == null ? new List<UsuarioClientePermissaoResponse>() : usuario.Permissoes.SelectMany(x => x).ToList();

                // PasswordBox.Password is not a bindable property, so the box is filled by hand
                // and read back in SalvaUsuarioAsync.
                TextSenha.Password = usuario.Senha;

                CarregaFiltrosPadrao();

                CarregaEquipe(usuarioClienteID);

                TextNome.Focus();

                UsuarioCarregado = true;

                ScrollUsuario.ScrollToTop();

                Serilog.Log.Information("[Carregar usuário]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Carregar usuário]: Erro");
                throw;
            }
        }

        private void DrawUsuario(UsuarioClienteResponse usuario)
        {
            ID = usuario.ID;
            Email = usuario.Email;
            Senha = usuario.Senha;
            Nome = usuario.Nome;
            Cargo = usuario.Cargo;
            PermiteExportar = usuario.PermiteExportar;
            Perfil = usuario.Perfil;
            // A missing value from the server is shown as no full data access.
            AcessoCompletoAosDados = usuario.AcessoCompletoAosDados ?? false;
            AcessaValor = usuario.AcessaValor;
            AcessaRentabilidade = usuario.AcessaRentabilidade;
            AcessaValorAdicional1 = usuario.AcessaValorAdicional1;
            AcessaValorAdicional2 = usuario.AcessaValorAdicional2;
            AcessaValorAdicional3 = usuario.AcessaValorAdicional3;
            AcessaValorAdicional4 = usuario.AcessaValorAdicional4;
            AcessaValorAdicional5 = usuario.AcessaValorAdicional5;
            Equipe = usuario.Equipe == null ? new List<UsuarioCliente>() : usuario.Equipe.ToList();
        }

        /// <summary>
        /// Candidates are Comum users other than the edited one, ticked when present in Equipe:
        /// with A (Comum, 1), B (Comum, 2), C (Supervisor, 3) and C's Equipe [1], editing C lists A
        /// ticked and B unticked. ID 0 or no list keeps the current ListaEquipe.
        /// </summary>
        private void CarregaEquipe(int usuarioID)
        {
            if (usuarioID == 0)
            {
                return;
            }

            if (Usuarios == null)
            {
                return;
            }

            ListaEquipe = new ObservableCollection<EquipeUsuario>(
                Usuarios
                .Where(x => x.Perfil == eUsuarioClientePerfil.Comum)
                .Where(x => x.ID != usuarioID)
                .Select(x => new EquipeUsuario(x, Equipe.Any(y => y.ID == x.ID))));
        }

        /// <summary>
        /// Same types as CarregaFiltrosPadrao but with no allowed values, for a blank user.
        /// </summary>
        private void CarregaFiltrosNovoUsuario()
        {
            var tipos = Tipo.RetornaTipos(_stringConexao).Where(t => t.Ativo && t.PermiteFiltro).ToList();

            TiposPermissoes = new ObservableCollection<TipoPermissao>(tipos.Select(tipo =>
            {
                return new TipoPermissao(tipo, new ObservableCollection<string>());
            }).OrderBy(x => x.Tipo.DescricaoPlural));
        }

        private void CarregaFiltrosPadrao()
        {
            var tipos = Tipo.RetornaTipos(_stringConexao).Where(t => t.Ativo && t.PermiteFiltro).ToList();

            TiposPermissoes = new ObservableCollection<TipoPermissao>(tipos.Select(tipo =>
            {
                // Picks the rows of this type and sorts their values: rows "Sul" and "Norte" for a
                // type whose TipoColuna is 3 give ["Norte", "Sul"].
                var valoresTipo = Permissoes.Where(f => f.Tipo == (int)tipo.TipoColuna).Select(t => t.Valor).OrderBy(x => x).ToArray();
                return new TipoPermissao(tipo, new ObservableCollection<string>(valoresTipo));
            }).OrderBy(x => x.Tipo.DescricaoPlural));
        }

        private async Task SalvaUsuarioAsync()
        {
            try
            {
                // Refuses to save when the form was only blanked by LimpaUsuario, not opened by a
                // selection or Adicionar.
                if (!UsuarioCarregado)
                {
                    throw new ArgumentNullException("Usuário obrigatório");
                }

                // Decides both the email prompt and which success message is shown.
                var usuarioNovo = ID == 0;

                Senha = TextSenha.Password;

                ValidaDadosObrigatorios();

                // Runs after the field checks, so a missing name is reported before the
                // administrator rule.
                ValidaSeExisteAdministrador();

                await SalvaDadosAsync();

                // The email prompt appears only for new users; a send failure is shown but does
                // not undo or fail the save.
                if (usuarioNovo && (MessageBox.Show("Deseja enviar um email ao usuário informando seu login e senha?", "Enviar email com dados de acesso", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes))
                {
                    try
                    {
                        await EnviarEmailAsync();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("Desculpe, houve um problema ao enviar o email ao usuário.\n\n" + ex.Message, "Erro ao enviar", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
                }

                // Cleared before the modal success message so the busy state ends while the box is
                // open.
                Salvando = false;

                if (usuarioNovo)
                {
                    MessageBox.Show("Usuário criado com sucesso!", "Usuario criado", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }
                else
                {
                    MessageBox.Show("Alterações salvas com sucesso!", "Alterações salvas", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }

                Serilog.Log.Information("[Salvar usuário]: Salvo com sucesso");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Salvar usuário]: Erro");
                throw;
            }
            finally
            {
                // Runs on failure too, so the form stays editable after an error; on success
                // BtnSalvar_Click then calls LimpaUsuario, which sets it false.
                UsuarioCarregado = true;

                Serilog.Log.Information("[Salvar usuário]: Finalizado");
            }
        }

        /// <summary>
        /// Passes if the edited user is an administrator or some other listed user is; e.g. if ID 4
        /// is the only admin, saving ID 4 as Comum throws. A new user (ID 0) passes with any
        /// existing admin.
        /// </summary>
        private void ValidaSeExisteAdministrador()
        {
            if (Perfil == eUsuarioClientePerfil.Administrador)
            {
                return;
            }

            if (Usuarios.Any(x => x.ID != ID && x.Administrador))
            {
                return;
            }

            throw new Exception("Você deve cadastrar ao menos um usuário como administrador");
        }

        /// <summary>
        /// Missing or invalid fields throw MissingFieldException; the supervisor team rule throws a
        /// plain Exception, so BtnSalvar_Click formats the two differently.
        /// </summary>
        private void ValidaDadosObrigatorios()
        {
            if (string.IsNullOrWhiteSpace(Nome))
            {
                throw new MissingFieldException("Nome obrigatório");
            }

            if (string.IsNullOrWhiteSpace(Email))
            {
                throw new MissingFieldException("Email obrigatório");
            }

            if (string.IsNullOrWhiteSpace(Senha))
            {
                throw new MissingFieldException("Senha obrigatória");
            }

            if (!Email.IsValidEmail())
            {
                throw new MissingFieldException("Email inválido");
            }

            if (Perfil == eUsuarioClientePerfil.Supervisor)
            {
                if (ListaEquipe == null || !ListaEquipe.Any(x => x.Selecionado))
                {
                    throw new Exception("Adicione ao menos um usuário à equipe do supervisor");
                }
            }
        }

        /// <summary>
        /// Profile-dependent fields are sent only for their profile: Supervisor sends
        /// AcessoCompletoAosDados and the ticked team IDs, Comum sends permissions, and the others
        /// send null. Ativo is sent as true.
        /// </summary>
        private async Task<UsuarioCliente> SalvaDadosAsync()
        {
            var usuario = new UsuarioClienteRequest
            {
                ClienteID = _cliente.ID,
                Email = Email,
                Senha = Senha,
                Nome = Nome,
                Cargo = Cargo,
                PermiteExportar = PermiteExportar,
                AcessaValor = AcessaValor,
                AcessaRentabilidade = AcessaRentabilidade,
                AcessaValorAdicional1 = AcessaValorAdicional1,
                AcessaValorAdicional2 = AcessaValorAdicional2,
                AcessaValorAdicional3 = AcessaValorAdicional3,
                AcessaValorAdicional4 = AcessaValorAdicional4,
                AcessaValorAdicional5 = AcessaValorAdicional5,
                Ativo = true,
                Perfil = Perfil,
                AcessoCompletoAosDados = Perfil == eUsuarioClientePerfil.Supervisor ? AcessoCompletoAosDados : (bool?)null,
                Equipe = Perfil == eUsuarioClientePerfil.Supervisor ? ListaEquipe.Where(x => x.Selecionado).Select(x => x.Usuario.ID).ToArray() : null,
                Permissoes = Perfil == eUsuarioClientePerfil.Comum ? Permissoes.Select(filtro => new UsuarioClientePermissaoRequest(filtro.Tipo, filtro.Valor)).ToList() : null
            };

            // ID 0 creates; any other ID updates that user.
            if (ID == 0)
            {
                return await UsuarioCliente.CreateAsync(usuario, Token);
            }

            return await UsuarioCliente.UpdateAsync(usuario, ID, Token);
        }

        /// <summary>
        /// Unlike the save check, the profile of the user being deleted is ignored: some other
        /// listed user must be an administrator.
        /// </summary>
        private void ValidaSeExisteAdministradorParaExclusao()
        {
            if (Usuarios.Any(x => x.ID != ID && x.Administrador))
            {
                return;
            }

            throw new Exception("Você deve manter ao menos um usuário como administrador");
        }

        private void BtnAdicionar_Click(object sender, RoutedEventArgs e)
        {
            // At the limit, this opens the purchase dialog and keeps the old limit when no new
            // quantity comes back; the form is not opened, so Adicionar must be clicked again.
            if (NumeroUsuarios >= LimiteUsuarios)
            {
                var frmContratar = new frmContratarUsuarios(_cliente.ValorUsuarioExtra, Token);

                frmContratar.ShowDialog();

                _cliente.Usuarios = frmContratar.NovaQuantidade ?? _cliente.Usuarios;

                LimiteUsuarios = _cliente.Usuarios;

                return;
            }

            // Triggers SelectionChanged with index -1, which returns without loading anything.
            ListUsuarios.UnselectAll();

            LimpaUsuario();

            // Marks the blank form as editable so SalvaUsuarioAsync accepts it as a new user.
            UsuarioCarregado = true;

            TextNome.Focus();

            ScrollUsuario.ScrollToTop();
        }

        private async void BtnExcluir_Click(object sender, RoutedEventArgs e)
        {
            Serilog.Log.Information("[Exclusão de usuário]: Iniciando...");

            try
            {
                // Nothing to delete for an unsaved user.
                if (ID == 0)
                {
                    return;
                }

                if (MessageBox.Show("Deseja realmente excluir o usuário " + Email + "?", "Excluir usuário", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                {
                    Serilog.Log.Information("[Exclusão de usuário]: Cancelado pelo usuário");
                    return;
                }

                // Set only after confirmation; the finally clears it on every path, including the
                // early returns.
                Carregando = true;

                ValidaSeExisteAdministradorParaExclusao();

                await UsuarioCliente.DeleteAsync(ID, Token);

                // Reloads before clearing so LimpaUsuario builds team candidates from the list
                // without the deleted user.
                await CarregaListaUsuariosAsync();

                LimpaUsuario();

                Serilog.Log.Information("[Exclusão de usuário]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Exclusão de usuário]: Erro");

                MessageBox.Show("Houve um erro ao excluir o usuário.\n\n" + ex.Message, "Erro ao excluir", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
            finally
            {
                Serilog.Log.Information("[Exclusão de usuário]: Finalizado");

                Carregando = false;
            }
        }

        private void LimpaUsuario()
        {
            // Reads Usuarios, so it requires the list to be loaded; every Comum user is offered
            // unticked, since a new user has no ID to exclude.
            IEnumerable<EquipeUsuario> NovaEquipe()
            {
                return Usuarios
                .Where(x => x.Perfil == eUsuarioClientePerfil.Comum)
                .Select(x => new EquipeUsuario(x, false));
            }

            ID = 0;
            Email = "";
            Senha = "";
            Nome = "";
            Cargo = "";
            // A new user starts as Comum with every access flag turned on.
            PermiteExportar = true;
            Perfil = eUsuarioClientePerfil.Comum;
            AcessaValor = true;
            AcessaRentabilidade = true;
            AcessaValorAdicional1 = true;
            AcessaValorAdicional2 = true;
            AcessaValorAdicional3 = true;
            AcessaValorAdicional4 = true;
            AcessaValorAdicional5 = true;
            AcessoCompletoAosDados = true;
            TextSenha.Password = "";
            // The form is blank but not editable for saving until a selection or Adicionar.
            UsuarioCarregado = false;
            ListaEquipe = new ObservableCollection<EquipeUsuario>(NovaEquipe());
            Equipe = new List<UsuarioCliente>();
            Permissoes = new List<UsuarioClientePermissaoResponse>();
            CarregaFiltrosNovoUsuario();

            UltimoAcesso = null;
        }

        /// <summary>
        /// Each of the five Valor column types is expected in the list from Tipo.RetornaTipos, as
        /// each FirstOrDefault result is read directly.
        /// </summary>
        private void CarregaNomesCustomizados()
        {
            var tipos = Tipo.RetornaTipos(_stringConexao);

            NomeValor1 = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor1).DescricaoPlural;
            NomeValor2 = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor2).DescricaoPlural;
            NomeValor3 = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor3).DescricaoPlural;
            NomeValor4 = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor4).DescricaoPlural;
            NomeValor5 = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor5).DescricaoPlural;

            Valor1Visivel = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor1).Ativo;
            Valor2Visivel = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor2).Ativo;
            Valor3Visivel = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor3).Ativo;
            Valor4Visivel = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor4).Ativo;
            Valor5Visivel = tipos.FirstOrDefault(x => x.TipoColuna == eTipoColuna.Valor5).Ativo;
        }

        private void LinkEditarPermissoes_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var link = sender as Button;
                // The button's Tag carries the Tipo whose permissions are edited.
                var tipo = link.Tag as Tipo;

                var frmEditar = new frmEditarPermissoes(Permissoes, tipo, _stringConexao, Nome);

                frmEditar.ShowDialog();

                // Keeps the dialog's rows for the edited type and every row of other types: rows
                // tipo 2 "A" and tipo 3 "X", edited to tipo 2 "B", become "B" and "X".
                Permissoes = frmEditar.Permissoes.Union(Permissoes.Where(x => x.Tipo != (int)tipo.TipoColuna)).ToList();

                // Rebuilds TiposPermissoes so the shown values follow the merged list.
                CarregaFiltrosPadrao();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Editar permissões]: Erro");

                MessageBox.Show("Desculpe, houve um erro ao editar as permissões.\n\nVerifique sua conexão à internet e tente novamente.", "Erro ao editar permissões", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        private void FiltrosAlterados()
        {
            // Nothing to filter before the list has loaded.
            if (UsuariosFiltrados == null)
            {
                return;
            }

            var valorDigitado = FiltroUsuarios.ToLower();

            // Assigning Filter refreshes the view; the match is a lower-cased substring of Login
            // or Cargo, so "ana" matches the login "Mariana".
            UsuariosFiltrados.Filter = x =>
            {
                var usuario = x as UsuarioCliente;

                if (usuario is null)
                {
                    return false;
                }

                return usuario.Login.ToLowerInvariant().Contains(valorDigitado) || usuario.Cargo.ToLowerInvariant().Contains(valorDigitado);
            };
        }

        private async void EnviarEmail_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("Será enviado um email com as instruções de acesso ao Cyreren BI, incluindo instalador, licença de uso e senha, para '" + Email + "'.\n\nDeseja continuar?", "Enviar email", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                return;
            }

            EnviandoEmail = true;

            try
            {
                await EnviarEmailAsync();

                // Cleared before the modal success message so the sending state ends while the box
                // is open.
                EnviandoEmail = false;

                MessageBox.Show("Email enviado com sucesso!", "Email enviado", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Desculpe, houve um problema ao enviar o email ao usuário.\n\n" + ex.Message, "Erro ao enviar", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
            finally
            {
                EnviandoEmail = false;
            }
        }

        private async Task EnviarEmailAsync()
        {
            // Checks only that Email is not blank; the format check happens in
            // ValidaDadosObrigatorios during saving.
            if (string.IsNullOrWhiteSpace(Email))
            {
                throw new Exception("Email vazio ou inválido");
            }

            // Sends the current buffer values, so an existing user's email carries the Senha
            // loaded by DrawUsuario or set at the last save.
            await EmailServices.EnviaEmailDadosAcessoAsync(Email, Senha, Nome, Token);
        }
    }
}
