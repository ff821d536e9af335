using ValraRen.Helpers;
using ValraRen.Helpers.Configuracao;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.Model;
using ValraRen.Views.Configuracoes.Menu;
using Cyreren.Helpers;
using Cyreren.Services;
using Cyreren.Services.Helpers;
using Cyreren.Services.Licenciamento;
using Cyreren.Services.Model;
using Serilog;
using PropertyChanged;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using static ValraRen.Helpers.Extensions.ArgumentNullExceptionExtensions;

namespace ValraRen.Views.Configuracoes
{
    /// <summary>
    /// ViewModel da janela de configurações do sistema.
    /// </summary>
    public class ConfiguracoesViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Configurações globais do sistema.
        /// </summary>
        private Configuracao _configuracao;

        /// <summary>
        /// Chave de licença antes de salvar as configurações.
        /// </summary>
        private string _chaveInicial;

        /// <summary>
        /// Item de menu correspondendo a página exibida na interface.
        /// </summary>
        public MenuItem PaginaSelecionada { get; set; }

        /// <summary>
        /// Título da página selecionada.
        /// </summary>
        public string Titulo => PaginaSelecionada.Texto ?? "Licença";

        /// <summary>
        /// Visibilidade do indicador de carregamento de licença.
        /// </summary>
        public bool CarregandoVisivel { get; set; }

        /// <summary>
        /// Caminho do banco de dados.
        /// </summary>
        public string CaminhoBanco { get; set; }

        /// <summary>
        /// Indica que a licença é válida.
        /// </summary>
        public bool LicencaValida => Licenca != null && Licenca.StatusLicenca == eStatusLicenca.Valida;

        /// <summary>
        /// Tipo do banco definido na configuração.
        /// </summary>
        public eTipoBanco TipoBanco { get; set; }

        /// <summary>
        /// Informações da licença em uso.
        /// </summary>
        public Licenca Licenca { get; set; }

        /// <summary>
        /// Indica que o sistema deve ser reiniciado para que as mudanças tenham efeito.
        /// </summary>
        public bool RequerReinicio { get; set; }

        /// <summary>
        /// Login do usuário logado na aplicação.
        /// </summary>
        public string Login { get; set; } = string.Empty;

        /// <summary>
        /// Indica que o usuário esta logado para informar o usuário na interface.
        /// </summary>
        public bool UsuarioLogadoVisivel => !string.IsNullOrWhiteSpace(Login);

        /// <summary>
        /// Indica que o usuário logado é administrador.
        /// </summary>
        public bool UsuarioAdministrador { get; private set; }

        /// <summary>
        /// Indica que a versão atual é a padrão.
        /// </summary>
        public bool VersaoPadraoVisivel { get; private set; }

        /// <summary>
        /// Inidica que a versão atual é a indústria.
        /// </summary>
        public bool VersaoIndustriaVisivel { get; private set; }

        /// <summary>
        /// Habilitação do uso de banco de dados na nuvem, somente para clientes CRM.
        /// </summary>
        public bool BancoNuvemHabilitado { get; set; }

        /// <summary>
        /// Tempo desde a atualização do banco na nuvem.
        /// </summary>
        public string TempoAtualizacaoBancoNuvem { get; set; } = string.Empty;

        /// <summary>
        /// Carregamento de ultima atualização do banco de dados na nuvem.
        /// </summary>
        public bool CarregandoBancoNuvem { get; set; }

        /// <summary>
        /// Status de carregamento da quantidade de usuários da chave.
        /// </summary>
        public bool UsuariosCarregados { get; set; }

        /// <summary>
        /// Quantidade de usuários usando a chave.
        /// </summary>
        public int UsuariosCadastrados { get; private set; }

        /// <summary>
        /// Quantidade total de usuários comprados da chave.
        /// </summary>
        public int UsuariosDisponiveis { get; private set; }

        /// <summary>
        /// Indica se as preferências 'Risco de Perda', 'Mix' serão carregadas segundo a Versão Beta.
        /// </summary>
        public bool ProgramaBeta { get; set; }

        /// <summary>
        /// Indica se devoluções serão ou não consideradas no faturamento.
        /// </summary>
        public bool DesconsiderarDevolucoes { get; set; }

        /// <summary>
        /// Construtor da classe.
        /// </summary>
        /// <param name="emailUsuarioLogado">Cliente logado na aplicação.</param>
        public ConfiguracoesViewModel(string? emailUsuarioLogado)
        {
            Login = emailUsuarioLogado ?? "";
        }

        /// <summary>
        /// Recupera o tipo de banco de dados da configuração atual.
        /// </summary>
        /// <returns></returns>
        private eTipoBanco GetTipoBancoFromConfig()
        {
            // The demo flag wins over the path, so a demo configuration is never reported as cloud
            // or local.
            if (_configuracao.BancoDemo)
            {
                return eTipoBanco.Demonstracao;
            }

            string caminhoBancoNuvem = Cyreren.Services.CloudDatabaseServices.GetCloudDatabasePath();

            // Only an exact match with the cloud path counts as cloud; any other path, including
            // an empty one, is local.
            if (_configuracao.CaminhoBanco == caminhoBancoNuvem)
            {
                return eTipoBanco.Nuvem;
            }

            return eTipoBanco.Local;
        }

        /// <summary>
        /// Salva os valores de configuração atuais.
        /// </summary>
        private void SalvaConfiguracoes()
        {
            string GetCaminhoBanco()
            {
                if (TipoBanco == eTipoBanco.Nuvem)
                {
                    // For cloud, the saved path is always the cloud path, whatever CaminhoBanco
                    // holds.
                    return Cyreren.Services.CloudDatabaseServices.GetCloudDatabasePath();
                }

                return CaminhoBanco;
            }

            _configuracao.CaminhoBanco = GetCaminhoBanco();
            _configuracao.BancoDemo = TipoBanco == eTipoBanco.Demonstracao;

            IPreferencias preferencias = Preferencias.GetPreferencias();
            preferencias.ProgramaBeta = ProgramaBeta;
            preferencias.DesconsiderarDevolucoes = DesconsiderarDevolucoes;
            preferencias.Salvar();
        }

        /// <summary>
        /// Carrega as informações necessárias para a visualização das configurações de maneira assíncrona.
        /// </summary>
        /// <returns>Tarefa para execução assíncrona.</returns>
        public async Task LoadAsync()
        {
            _configuracao = ConfiguracaoStorage.GetConfiguracao();
            // The licence must be loaded first, because both background loaders read Licenca and
            // return early when it is null or invalid.
            await CarregaLicencaAsync();
            CarregaBanco();
            // These two calls are not awaited, so LoadAsync returns while they run; they set their
            // own loading flags for the view.
            _ = CarregaInformacoesBancoNuvemAsync();
            _ = CarregaInformacoesUsuariosCadastradosAsync();

            IPreferencias preferencias = Preferencias.GetPreferencias();
            ProgramaBeta = preferencias.ProgramaBeta;
            DesconsiderarDevolucoes = preferencias.DesconsiderarDevolucoes;
            // Demo sessions never show admin options or either plan version.
            UsuarioAdministrador = !SessionSettings.EhDemonstracao && SessionSettings.Usuario?.Administrador == true;
            // With no client in the session, neither version flag is true.
            VersaoPadraoVisivel = SessionSettings.Cliente != null && !SessionSettings.EhDemonstracao && SessionSettings.Cliente.Plano != ePlano.Industria;
            VersaoIndustriaVisivel = SessionSettings.Cliente != null && !SessionSettings.EhDemonstracao && SessionSettings.Cliente.Plano == ePlano.Industria;
        }

        /// <summary>
        /// Carrega as informações da licença de maneira assíncrona.
        /// </summary>
        /// <returns></returns>
        private async Task CarregaLicencaAsync()
        {
            ThrowIfNullOrEmpty(_configuracao);
            Licenca? licenca;

            if (_configuracao.BancoDemo)
            {
                // In demo mode the licence comes from storage without a remote call.
                licenca = Storages.LicencaStorage.GetLicencaDemonstracao();
            }
            else
            {
                licenca = await Storages.LicencaStorage.GetLicencaAsync();
            }

            Licenca = licenca;

            // This is captured at load time as the baseline for detecting a licence change on
            // save.
            _chaveInicial = Licenca?.Chave ?? "";
        }

        /// <summary>
        /// Carrega as informações do banco de dados armazenadas na configuração.
        /// </summary>
        private void CarregaBanco()
        {
            CaminhoBanco = _configuracao.CaminhoBanco;
            TipoBanco = GetTipoBancoFromConfig();
        }

        /// <summary>
        /// Realiza o download do banco de dados na nuvem.
        /// </summary>
        /// <returns>Tarefa para execução assíncrona.</returns>
        public async Task BaixaNovoBancoAsync()
        {
            Log.Information("[Baixa banco da nuvem]: Iniciando...");

            try
            {
                CarregandoBancoNuvem = true;
                await Cyreren.Services.CloudDatabaseServices.DownloadDatabase(Licenca.Chave);
                // The refresh sets the loading flag and clears it again, and the outer finally
                // clears it once more.
                await CarregaInformacoesBancoNuvemAsync();
                Log.Information("[Baixa banco da nuvem]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Baixa banco da nuvem]: Erro");
                // The exception is rethrown so the caller can report it; finally still clears the
                // loading flag.
                throw;
            }
            finally
            {
                CarregandoBancoNuvem = false;
                Log.Information("[Baixa banco da nuvem]: Finalizado");
            }
        }

        /// <summary>
        /// Carrega as informações do banco da nuvem de maneira assíncrona.
        /// </summary>
        /// <returns></returns>
        public async Task CarregaInformacoesBancoNuvemAsync()
        {
            // Only an Invalida status stops the check; any other status still queries the cloud.
            if (Licenca == null || Licenca.StatusLicenca == eStatusLicenca.Invalida)
            {
                return;
            }

            try
            {
                CarregandoBancoNuvem = true;

                BancoNuvemHabilitado = await Cyreren.Services.CloudDatabaseServices.HasCloudDatabaseAsync(Licenca.Chave);

                if (BancoNuvemHabilitado)
                {
                    CloudDatabaseConfig cloudDatabaseConfig = CloudDatabaseConfig.GetCloudDatabaseConfig();
                    // The elapsed-time text is lowercased so it reads as part of the sentence.
                    TempoAtualizacaoBancoNuvem = "Banco atualizado " + cloudDatabaseConfig.data.GetEllapsedTimeDescription().ToLower() + ".";
                }
            }
            finally
            {
                CarregandoBancoNuvem = false;
            }
        }

        /// <summary>
        /// Carrega a quantidade de usuários utilizados na chave atual.
        /// </summary>
        /// <returns></returns>
        public async Task CarregaInformacoesUsuariosCadastradosAsync()
        {
            if (Licenca == null || Licenca.StatusLicenca == eStatusLicenca.Invalida || SessionSettings.Token == null)
            {
                return;
            }

            try
            {
                // On failure the catch only logs, so this stays false and the view keeps its
                // not-loaded state.
                UsuariosCarregados = false;

                // Both requests start before either is awaited, so they run at the same time.
                Task<ClienteCRM?> clienteCRMTask = CRMServices.GetClienteCRMAsync(Licenca.Chave);
                Task<int> quantidadeUsuariosTask = CRMServices.GetQuantidadeUsuariosAsync(SessionSettings.Token);

                ClienteCRM? clienteCRM = await clienteCRMTask;
                UsuariosDisponiveis = clienteCRM.Usuarios;

                UsuariosCadastrados = await quantidadeUsuariosTask;

                UsuariosCarregados = true;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Carregar quantidades de usuários]: Erro");
            }
        }

        /// <summary>
        /// Define novo tipo de banco com base nos dados e licença disponíveis.
        /// </summary>
        public void DefineNovoTipoBanco()
        {
            // Priority is cloud first, then local when the licence is valid, otherwise demo.
            if (BancoNuvemHabilitado)
            {
                TipoBanco = eTipoBanco.Nuvem;
            }
            else if (LicencaValida)
            {
                TipoBanco = eTipoBanco.Local;
            }
            else
            {
                TipoBanco = eTipoBanco.Demonstracao;
            }
        }

        /// <summary>
        /// Método para fechar a janela do view.
        /// </summary>
        public Action CloseAction { get; set; }

        /// <summary>
        /// Evento informando alteração de valores.
        /// </summary>
        public event PropertyChangedEventHandler? PropertyChanged;

        private ICommand? _salvar;

        /// <summary>
        /// Recupera o ICommand para salvar configurações.
        /// </summary>
        public ICommand Salvar
        {
            get
            {
                // The command is created once and reused on later reads.
                if (_salvar == null)
                {
                    _salvar = new RelayCommand(() =>
                    {
                        try
                        {
                            // Validation runs first, so a failure leaves both configuration and
                            // preferences unsaved and shows its message in the warning box.
                            Valida();

                            // This must run before SalvaConfiguracoes, because it compares the
                            // stored configuration with the screen values; after saving they would
                            // always match and no restart would be detected.
                            RequerReinicio = GetRequerReinicio();

                            SalvaConfiguracoes();
                            // Preferences are saved inside SalvaConfiguracoes, before the
                            // configuration properties are written here.
                            _configuracao.SalvaPropriedades();

                            if (RequerReinicio)
                            {
                                MessageBox.Show("Configurações salvas com sucesso!\n\nO Cyreren BI será reiniciado com as novas configurações.", "Cyreren BI", MessageBoxButton.OK, MessageBoxImage.Information);
                                
                                // The new instance is started before shutdown. If the executable
                                // path can't be read, the application still shuts down without
                                // relaunching.
                                string? caminhoExe = Process.GetCurrentProcess().MainModule?.FileName;
                                if (caminhoExe != null)
                                {
                                    Process.Start(caminhoExe);
                                }

                                Application.Current.Shutdown();
                            }
                            else
                            {
                                MessageBox.Show("Configurações salvas com sucesso!", "Cyreren BI", MessageBoxButton.OK, MessageBoxImage.Information);

                                // The view must assign CloseAction before saving without a
                                // restart.
                                CloseAction.Invoke();
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Erro ao salvar", MessageBoxButton.OK, MessageBoxImage.Warning);
                        }
                    });
                }

                return _salvar;
            }
        }

        public bool GetRequerReinicio()
        {
            if (_configuracao.CaminhoBanco != CaminhoBanco)
            {
                return true;
            }

            // A switch between demo and local with the same path changes only the flag, so it is
            // checked on its own.
            if (_configuracao.BancoDemo != (TipoBanco == eTipoBanco.Demonstracao))
            {
                return true;
            }

            // A null licence and an empty key both count as "", which matches how _chaveInicial is
            // captured.
            if ((Licenca?.Chave ?? "") != _chaveInicial)
            {
                return true;
            }

            // This catches a switch to cloud while CaminhoBanco still holds the old local path.
            // The check at the top misses it because it compares the screen path, but saving
            // writes the cloud path.
            if (CaminhoBanco != Cyreren.Services.CloudDatabaseServices.GetCloudDatabasePath() && TipoBanco == eTipoBanco.Nuvem)
            {
                return true;
            }

            return false;
        }

        private void Valida()
        {
            // Only a local database needs an existing file; cloud and demo return without checks.
            if (TipoBanco != eTipoBanco.Local)
            {
                return;
            }

            if (string.IsNullOrWhiteSpace(CaminhoBanco))
            {
                throw new Exception("Selecione um banco de dados.");
            }

            if (!File.Exists(CaminhoBanco))
            {
                throw new Exception($"O banco de dados selecionado não foi encontrado em {CaminhoBanco}.");
            }
        }
    }
}
