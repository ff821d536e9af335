/*
 * Hosts a WPF report of client activity history that shows one of two report controls, a
 * per-client view or a per-city view, chosen by the AnalisarCliente and AnalisarCidade toggles. On
 * load it reads saved preferences, then optional module settings, then checks a toggle; the
 * toggle's Checked handler builds the report through CarregaRelatorio. The five activity-type
 * flags feed GetTiposSelecionados, which is passed both when a report is created and on each later
 * flag change. Report events for filters, new tabs and data updates are forwarded to this module's
 * own events or used to clear the search box. The chosen view and panel visibility are saved back
 * to preferences on unload.
 */
using PropertyChanged;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade.Visualizacoes;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade
{
	/// <summary>
	/// Interaction logic for RelatorioHistoricoAtividade.xaml
	/// </summary>
	public partial class RelatorioHistoricoAtividade : UserControl, INotifyPropertyChanged, IModulo, IDisposable
	{
		/// <summary>
		/// Stays null when built through the two-argument constructor, which sends start-up down
		/// the saved-preferences path instead of the settings path.
		/// </summary>
		private readonly IConfiguracoesModulo _configuracoes;

		private IPreferencias _preferencias;
		/// <summary>
		/// Activity list passed to the report when type flags change; it is assigned only in
		/// AnalisarCliente_Checked, so the city view keeps whatever the client view last computed,
		/// or null.
		/// </summary>
		private List<IElementoTipoAtividade> _atividade;

		/// <summary>
		/// Becomes true only after Loaded finishes without an exception; until then, flag changes
		/// do not push new types to the report.
		/// </summary>
		private bool _moduloIniciado;

		#region Campos

		private bool _permiteCompartilhar;
		private IRelatorioAtividade _relatorio;
		private Database _virtualDatabase;
		private UserControl _relatorioControl;
		private DateOnly _dataFinal;
		/// <summary>
		/// Each instance starts with its own random text, so two instances never begin with equal
		/// names.
		/// </summary>
		private string _nomeGrupoVisualizar = Guid.NewGuid().ToString();
		private string _nomeGrupoExibicao = Guid.NewGuid().ToString();
		private bool _atualizando;
		private bool _ativosVisiveis = true;
		private bool _novosVisiveis = true;
		private bool _recuperadosVisiveis = true;
		private bool _quaseInativosVisiveis = true;
		private bool _inativosVisiveis = true;
		private bool _buscaVisivel;
		private bool _painelConfiguracoesVisivel;
		private bool _painelClienteVisivel;
		private int[] _clientesSelecionados;

		#endregion Campos

		#region Propriedades

		public bool PermiteCompartilhar
		{
			get => _permiteCompartilhar;
			private set
			{
				if (_permiteCompartilhar == value) return;

				_permiteCompartilhar = value;
				OnPropertyChanged();
			}
		}
		/// <summary>
		/// DoNotNotify comes from the PropertyChanged weaving library and excludes the property
		/// from generated change notification; the setters here raise it by hand.
		/// </summary>
		[DoNotNotify]
		public Func<string, Task> CreateExcelFile => SaveExcel;
		[DoNotNotify]
		public Action CopiarConteudo => Relatorio.CopiarConteudoParaAreaDeTransferencia;
		[DoNotNotify]
		public string NomeModuloCompartilhamento => Relatorio?.Nome ?? "";
		public IRelatorioAtividade Relatorio
		{
			get => _relatorio;
			private set
			{
				if (Equals(_relatorio, value)) return;

				_relatorio = value;
				// Raises notifications for the properties derived from the report, so bindings
				// reread them for the new instance.
				OnPropertyChanged(nameof(CopiarConteudo));
				OnPropertyChanged(nameof(NomeModuloCompartilhamento));
				OnPropertyChanged(nameof(PossuiResultado));
				OnPropertyChanged();
			}
		}
		[DoNotNotify]
		public Database VirtualDatabase
		{
			get => _virtualDatabase;
			private set
			{
				if (Equals(_virtualDatabase, value)) return;

				_virtualDatabase = value;
				OnPropertyChanged();
			}
		}
		public UserControl RelatorioControl
		{
			get => _relatorioControl;
			set
			{
				if (Equals(_relatorioControl, value)) return;

				_relatorioControl = value;
				OnPropertyChanged();
			}
		}
		public DateOnly DataFinal
		{
			get => _dataFinal;
			set
			{
				if (_dataFinal == value) return;

				_dataFinal = value;
				OnPropertyChanged();
			}
		}

		public string NomeGrupoVisualizar
		{
			get => _nomeGrupoVisualizar;
			set
			{
				if (string.Equals(_nomeGrupoVisualizar, value)) return;

				_nomeGrupoVisualizar = value;
				OnPropertyChanged();
			}
		}

		public string NomeGrupoExibicao
		{
			get => _nomeGrupoExibicao;
			set
			{
				if (string.Equals(_nomeGrupoExibicao, value)) return;

				_nomeGrupoExibicao = value;
				OnPropertyChanged();
			}
		}

		public bool Atualizando
		{
			get => _atualizando;
			set
			{
				if (_atualizando == value) return;

				_atualizando = value;
				OnPropertyChanged();
			}
		}

		/// <summary>
		/// Each of the five type flags runs its change handler before raising PropertyChanged; the
		/// handler is async void, so the report update is started but not awaited by the setter.
		/// </summary>
		public bool AtivosVisiveis
		{
			get => _ativosVisiveis;
			set
			{
				if (_ativosVisiveis == value) return;

				_ativosVisiveis = value;
				OnAtivosVisiveisChanged();
				OnPropertyChanged();
			}
		}

		public bool NovosVisiveis
		{
			get => _novosVisiveis;
			set
			{
				if (_novosVisiveis == value) return;

				_novosVisiveis = value;
				OnNovosVisiveisChanged();
				OnPropertyChanged();
			}
		}

		public bool RecuperadosVisiveis
		{
			get => _recuperadosVisiveis;
			set
			{
				if (_recuperadosVisiveis == value) return;

				_recuperadosVisiveis = value;
				OnRecuperadosVisiveisChanged();
				OnPropertyChanged();
			}
		}

		public bool QuaseInativosVisiveis
		{
			get => _quaseInativosVisiveis;
			set
			{
				if (_quaseInativosVisiveis == value) return;

				_quaseInativosVisiveis = value;
				OnQuaseInativosVisiveisChanged();
				OnPropertyChanged();
			}
		}

		public bool InativosVisiveis
		{
			get => _inativosVisiveis;
			set
			{
				if (_inativosVisiveis == value) return;

				_inativosVisiveis = value;
				OnInativosVisiveisChanged();
				OnPropertyChanged();
			}
		}

		public bool BuscaVisivel
		{
			get => _buscaVisivel;
			set
			{
				if (_buscaVisivel == value) return;

				_buscaVisivel = value;
				OnPropertyChanged();
			}
		}

		public bool PainelConfiguracoesVisivel
		{
			get => _painelConfiguracoesVisivel;
			set
			{
				if (_painelConfiguracoesVisivel == value) return;

				_painelConfiguracoesVisivel = value;
				OnPainelConfiguracoesVisivelChanged();
				OnPropertyChanged();
			}
		}

		public bool PainelClienteVisivel
		{
			get => _painelClienteVisivel;
			set
			{
				if (_painelClienteVisivel == value) return;

				_painelClienteVisivel = value;
				OnPainelClienteVisivelChanged();
				OnPropertyChanged();
			}
		}

		/// <summary>
		/// Compared by reference, so a new array with the same ids still counts as a change.
		/// </summary>
		[DoNotNotify]
		public int[] ClientesSelecionados
		{
			get => _clientesSelecionados;
			set
			{
				if (Equals(_clientesSelecionados, value)) return;

				_clientesSelecionados = value;
				OnPropertyChanged();
			}
		}

		#endregion Propriedades

		#region Eventos

		/// <summary>
		/// Keeps the two side panels mutually exclusive; the equality guard in each setter stops
		/// the pair of handlers from calling each other endlessly.
		/// </summary>
		public void OnPainelConfiguracoesVisivelChanged()
		{
			if (PainelConfiguracoesVisivel)
			{
				PainelClienteVisivel = false;
			}
		}

		public void OnPainelClienteVisivelChanged()
		{
			if (PainelClienteVisivel)
			{
				PainelConfiguracoesVisivel = false;
			}
		}

		public async void OnAtivosVisiveisChanged()
		{
			await OpcaoSelecionadaAsync();
		}

		public async void OnNovosVisiveisChanged()
		{
			await OpcaoSelecionadaAsync();
		}

		public async void OnRecuperadosVisiveisChanged()
		{
			await OpcaoSelecionadaAsync();
		}

		public async void OnQuaseInativosVisiveisChanged()
		{
			await OpcaoSelecionadaAsync();
		}

		public async void OnInativosVisiveisChanged()
		{
			await OpcaoSelecionadaAsync();
		}

		public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;

		public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;

		public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

		public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

		public event PropertyChangedEventHandler PropertyChanged;

		#endregion Eventos

		#region IModulo

		public eModulo TipoModulo => eModulo.RelatorioAtividadeHistorico;

		public string Nome => "Histórico de Clientes";

		public ImageSource Icone => (ImageSource)FindResource("IconeMenuHistoricoCarteira");

		public bool PermiteFiltros => true;

		private bool _telaCheia;
		public bool TelaCheia
		{
			get => _telaCheia;
			set
			{
				if (_telaCheia == value) return;

				_telaCheia = value;
				OnPropertyChanged();
			}
		}
		private bool _estaProcessando;
		public bool EstaProcessando
		{
			get => _estaProcessando;
			set
			{
				if (_estaProcessando == value) return;

				_estaProcessando = value;
				OnPropertyChanged();
			}
		}
		public bool PermiteData => true;
		private bool _telaGrande;
		public bool TelaGrande
		{
			get => _telaGrande;
			set
			{
				if (_telaGrande == value) return;

				_telaGrande = value;
				OnPropertyChanged();
			}
		}

		/// <summary>
		/// Reports true while no report exists yet, so an empty-result state only appears once a
		/// loaded report says it has nothing.
		/// </summary>
		public bool PossuiResultado => Relatorio == null || Relatorio.PossuiResultado;

		private double _larguraMinimaTelaGrande = 1100;
		public double LarguraMinimaTelaGrande
		{
			get => _larguraMinimaTelaGrande;
			set
			{
				if (_larguraMinimaTelaGrande == value) return;

				_larguraMinimaTelaGrande = value;
				OnPropertyChanged();
			}
		}

		public RelatorioHistoricoAtividade(Database virtualDatabase, bool permiteExportar)
			: this(virtualDatabase, permiteExportar, null)
		{
		}

		/// <summary>
		/// Only stores inputs; no report is built until the control's Loaded event runs.
		/// </summary>
		public RelatorioHistoricoAtividade(Database virtualDatabase, bool permiteExportar, IConfiguracoesModulo configuracoes)
		{
			InitializeComponent();

			VirtualDatabase = virtualDatabase;
			_configuracoes = configuracoes;
			PermiteCompartilhar = permiteExportar;
		}

		#endregion IModulo

		#region Métodos

		/// <summary>
		/// Pushes the current type selection to the existing report instead of rebuilding it; it
		/// does nothing before start-up completes or while no report exists.
		/// </summary>
		private async Task OpcaoSelecionadaAsync()
		{
			if (!_moduloIniciado) return;
			if (Relatorio == null) return;

			await Relatorio.AtualizaTiposSelecionadosAsync(GetTiposSelecionados(), _atividade);
		}

		protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		#region Privados

		/// <summary>
		/// Order matters: preferences must be loaded before IniciaRelatorioPadrao reads them, and
		/// the settings flags must be set before a toggle is checked, because checking builds the
		/// report with the current GetTiposSelecionados. Because _moduloIniciado is still false
		/// while CarregaConfiguracoes sets the flags, those changes do not trigger
		/// OpcaoSelecionadaAsync.
		/// </summary>
		private async void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			try
			{
				DataContext = this;

				CarregaPreferencias();

				CarregaConfiguracoes();

				IniciaRelatorioPadrao();

				_moduloIniciado = true;

				Log.Information(Nome);
			}
			catch (Exception ex)
			{
				Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
				TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
			}
		}

		/// <summary>
		/// Explicit module settings take priority over the saved view preference.
		/// </summary>
		private void IniciaRelatorioPadrao()
		{
			if (_configuracoes != null)
			{
				CarregaRelatorioDoParametro();
			}
			else
			{
				CarregaRelatorioDasPreferencias();
			}
		}

		private void CarregaRelatorioDoParametro()
		{
			// The cast throws if the settings are of another type; the exception reaches the catch
			// in UserControl_Loaded.
			var configs = (ConfiguracoesHistoricoAtividade)_configuracoes;

			if (configs.Visualizacao == eVisualizacaoHistoricoAtividade.Cliente)
			{
				AnalisarCliente.IsChecked = true;
			}
			else
			{
				AnalisarCidade.IsChecked = true;
			}
		}

		private void CarregaRelatorioDasPreferencias()
		{
			// Any saved value other than Cidade falls back to the client view.
			if (_preferencias.Atividade_Historico_Visualizacao == eVisualizacaoHistoricoAtividade.Cidade)
			{
				AnalisarCidade.IsChecked = true;
			}
			else
			{
				AnalisarCliente.IsChecked = true;
			}
		}

		private void CarregaConfiguracoes()
		{
			if (_configuracoes == null)
			{
				return;
			}

			var configs = (ConfiguracoesHistoricoAtividade)_configuracoes;

			// A type missing from the settings list turns its flag off; for example, settings
			// holding only Ativo and Novo leave the other three flags false.
			AtivosVisiveis = configs.TiposAtividade.Contains(eTipoAtividade.Ativo);
			NovosVisiveis = configs.TiposAtividade.Contains(eTipoAtividade.Novo);
			RecuperadosVisiveis = configs.TiposAtividade.Contains(eTipoAtividade.Recuperado);
			QuaseInativosVisiveis = configs.TiposAtividade.Contains(eTipoAtividade.QuaseInativo);
			InativosVisiveis = configs.TiposAtividade.Contains(eTipoAtividade.Inativo);
		}

		private void CarregaPreferencias()
		{
			_preferencias = Preferencias.GetPreferencias();

			// If both panels were saved as visible, the second assignment wins through the
			// exclusivity handler, leaving only the settings panel open.
			PainelClienteVisivel = _preferencias.Atividade_Historico_PainelClientesVisivel;
			PainelConfiguracoesVisivel = _preferencias.Atividade_Historico_PainelConfiguracoesVisivel;
		}

		private IRelatorioAtividade GetRelatorio()
		{
			// IsChecked is a nullable bool, so reading Value throws when the toggle's state is
			// null.
			var visualizacao = AnalisarCliente.IsChecked.Value ? eElementoAtividade.Cliente : eElementoAtividade.Cidade;

			if (visualizacao == eElementoAtividade.Cidade)
			{
				return new RelatorioHistoricoAtividadeCidade(VirtualDatabase, GetTiposSelecionados(), PermiteCompartilhar);
			}
			else if (visualizacao == eElementoAtividade.Cliente)
			{
				return new RelatorioHistoricoAtividadeCliente(VirtualDatabase, PermiteCompartilhar, GetTiposSelecionados());
			}
			else
			{
				throw new Exception("Relatório não disponível");
			}
		}

		/// <summary>
		/// Types are added in a fixed order; for example, with only Novos and Inativos on, the
		/// result is [Novo, Inativo], and with every flag off, it is an empty array.
		/// </summary>
		private eTipoAtividade[] GetTiposSelecionados()
		{
			var tiposAtividades = new List<eTipoAtividade>();

			if (AtivosVisiveis)
			{
				tiposAtividades.Add(eTipoAtividade.Ativo);
			}

			if (NovosVisiveis)
			{
				tiposAtividades.Add(eTipoAtividade.Novo);
			}

			if (RecuperadosVisiveis)
			{
				tiposAtividades.Add(eTipoAtividade.Recuperado);
			}

			if (QuaseInativosVisiveis)
			{
				tiposAtividades.Add(eTipoAtividade.QuaseInativo);
			}

			if (InativosVisiveis)
			{
				tiposAtividades.Add(eTipoAtividade.Inativo);
			}

			return tiposAtividades.ToArray();
		}

		private void Visualizacao_FiltrosSelecionadosAlterados(object sender, FiltrosSelecionadosRelatorioEventArgs e)
		{
			FiltrosRapidosAlterados?.Invoke(sender, e);

			// Keeps only the ids of the selected filters; Id.Value throws for a filter whose Id is
			// null.
			ClientesSelecionados = e.Filtros.Select(filtro => filtro.Id.Value).ToArray();
		}

		private async void AnalisarCliente_Checked(object sender, RoutedEventArgs e)
		{
			// Computes the activity list for the date and period currently selected in the virtual
			// database, taking the activity settings and the returns option from preferences.
			var atividades = AtividadeService.GetAtividadeNaData(
				new ValraRen.Model.Elemento.Cliente(VirtualDatabase),
				VirtualDatabase.DataFinalSelecionada,
				VirtualDatabase.PeriodoSelecionado,
				VirtualDatabase.PeriodoPermitido,
				ConfiguracoesAtividade.GetFromPreferences(), 
				Preferencias.GetPreferencias().DesconsiderarDevolucoes);

			_atividade = atividades.Cast<IElementoTipoAtividade>().ToList();

			CarregaRelatorio();
		}

		private void AnalisarCidade_Checked(object sender, RoutedEventArgs e)
		{
			CarregaRelatorio();
		}

		/// <summary>
		/// Discards the current search, swaps in a freshly built report for the checked view, and
		/// then announces a filter reset with null filters.
		/// </summary>
		public void CarregaRelatorio()
		{
			Busca.Limpar();

			Relatorio = GetRelatorio();

			RelatorioControl = (UserControl)Relatorio;

			Relatorio.FiltrosSelecionadosAlterados += Visualizacao_FiltrosSelecionadosAlterados;
			// Clears the search box whenever the report says its data has been refreshed.
			Relatorio.DadosAtualizados += (se, ev) => Busca.Limpar();

			Pesquisar.Visibility = Relatorio.PermiteBusca ? Visibility.Visible : Visibility.Collapsed;

			BuscaVisivel = false;

			FiltrosRapidosAlterados?.Invoke(this, new(null));

			DataFinal = VirtualDatabase.DataFinalSelecionada;
		}

		/// <summary>
		/// Reloads the existing report's data and then syncs DataFinal with the database's selected
		/// date; it does nothing when no report has been built.
		/// </summary>
		public async Task Atualiza()
		{
			if (Relatorio == null) return;

			await Relatorio.AtualizaAsync();

			DataFinal = VirtualDatabase.DataFinalSelecionada;
		}

		/// <summary>
		/// Relies on _preferencias having been set during Loaded; the view is stored as Cliente or
		/// Cidade depending on which toggle is checked.
		/// </summary>
		private void UserControl_Unloaded(object sender, RoutedEventArgs e)
		{
			_preferencias.Atividade_Historico_Visualizacao = AnalisarCliente.IsChecked.Value ?
				eVisualizacaoHistoricoAtividade.Cliente :
				eVisualizacaoHistoricoAtividade.Cidade;

			_preferencias.Atividade_Historico_PainelClientesVisivel = PainelClienteVisivel;
			_preferencias.Atividade_Historico_PainelConfiguracoesVisivel = PainelConfiguracoesVisivel;

			_preferencias.Salvar();
		}

		private void Busca_BuscaAtualizada(object sender, EventArgs e)
		{
			// Search text is applied by the current report itself; nothing happens when no report
			// exists.
			Relatorio?.Busca(Busca.Valor);
		}

		/// <summary>
		/// Parameter changes in the settings panel reload the current report rather than rebuilding
		/// it.
		/// </summary>
		private async void PainelConfigurarAtividade_ParametrosAtualizados(object sender, EventArgs e)
		{
			await Atualiza();
		}

		private void PainelConfigurarAtividade_BotaoFecharClicado(object sender, EventArgs e)
		{
			PainelConfiguracoesVisivel = false;
		}

		public void Dispose()
		{
		}

		#endregion Privados

		#endregion Métodos

		private void PainelCliente_AdicionarAba(object sender, AdicionarAbaEventArgs e)
		{
			AdicionarAba?.Invoke(sender, e);
		}

		private void Busca_BuscaFechada(object sender, EventArgs e)
		{
			BuscaVisivel = false;
		}

		/// <summary>
		/// Writing the spreadsheet is left to the report; with no report, no file is written.
		/// </summary>
		private async Task SaveExcel(string caminho)
		{
			if (Relatorio == null) return;

			await Relatorio.SaveExcelFile(caminho);
		}

		private void PainelClienteControl_BotaoFecharClicado(object sender, EventArgs e)
		{
			PainelClienteVisivel = false;
		}
	}
}
