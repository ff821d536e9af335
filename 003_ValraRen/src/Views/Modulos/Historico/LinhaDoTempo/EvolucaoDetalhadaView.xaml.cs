/*
 * A WPF control that shows a detailed evolution report for the loaded database as a chart and a
 * table, with a legend shown on wide layouts. On load it restores the last Exibir, Periodo and
 * Total choices from preferences into three selection buttons. Their handlers copy each choice
 * into the matching property, and the PropertyChanged weaver then calls the On…Changed method,
 * which refreshes once the control is initialised. Atualiza works out the periods, fetches the
 * report rows with progress, feeds both the chart and the table, raises FiltrosRapidosAlterados
 * and saves the choices. Three checked handlers pick whether the chart, the table or both are
 * visible.
 */
#pragma warning disable 1591

namespace ValraRen.Views.Modulos.Historico.LinhaDoTempo
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Cyreren.Helpers.Datas;
    using ValraRen.Model;
    using ValraRen.Model.Elemento;
    using PropertyChanged;
    using Cyreren.Helpers;
    using Cyreren.Services.Model;
    using Serilog;
    using ValraRen.Helpers;
    using ValraRen.Services;
    using ValraRen.Storages;
    using ValraRen.Views.Modulos.Historico.LinhaDoTempo.Visualizacoes;
    using ValraRen.VirtualDatabase.DataModel;
    using ValraRen.Views.Controls.PopupSelecao;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;

    [AddINotifyPropertyChangedInterface]
    public partial class EvolucaoDetalhadaView : IModulo, IDisposable
    {
        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        
        /// <summary>
        /// Created in the constructor, so progress reports are posted to the synchronization
        /// context that was current at that point; each report is copied into Progresso for
        /// binding.
        /// </summary>
        private readonly Progress<double> _progresso;
        
        public double Progresso { get; set; }

        /// <summary>
        /// Gates every change-driven refresh, so property changes made before the first load
        /// finishes do not start their own Atualiza.
        /// </summary>
        public bool Iniciado { get; set; }
        
        /// <summary>
        /// GetNomeModulo reads the database, so replacing it also raises a change for
        /// NomeModuloCompartilhamento.
        /// </summary>
        [AlsoNotifyFor(nameof(NomeModuloCompartilhamento))]
        public Database VirtualDatabase { get; private set; }
        
        public eTipoSelecao ExibirAtual { get; set; }
        
        public eTipoSelecao PeriodoAtual { get; set; }
        
        public eTipoSelecao TotalAtual { get; set; }
        
        public string NomeRelatorioSelecionado { get; set; }
        
        public ImageSource IconePeriodoSelecionado { get; set; }
        
        public bool CampoBuscaVisivel { get; set; }
        
        public bool LegendaVisivel { get; set; }
        
        public string NomeGrupoVisualizar { get; set; }

        public List<eTipoSelecao> NaoExibirTipos { get; set; } = new List<eTipoSelecao>
        {
            eTipoSelecao.Pedido,
            eTipoSelecao.ItemDePedido
        };
        
        public bool PermiteCompartilhar { get; private set; }
        
        /// <summary>
        /// Both delegates forward to the table control, so exporting and copying act on the table
        /// contents and not on the chart.
        /// </summary>
        public Func<string, System.Threading.Tasks.Task> CreateExcelFile => ControleTabela.SaveExcelFile;
        public Action CopiarConteudo => ControleTabela.CopiarConteudoParaAreaDeTransferencia;
        public string NomeModuloCompartilhamento => GetNomeModulo(ExibirAtual, TotalAtual);

        public bool GraficoVisivel { get; private set; }
        
        public bool RelatorioVisivel { get; private set; }
        
        /// <summary>
        /// True only while both parts are shown; with a single part there is nothing to separate.
        /// </summary>
        public bool SeparadorVisivel
        {
            get
            {
                return GraficoVisivel && RelatorioVisivel;
            }
        }

        /// <summary>
        /// Awaits Atualiza only after initialisation, so changes made while loading do not start a
        /// second refresh.
        /// </summary>
        public async void OnTipoEvolucaoChanged()
        {
            if (Iniciado) await Atualiza();
        }

        public void OnPeriodoAtualChanged() => AtualizaSeIniciado();

        /// <summary>
        /// The refresh of the PeriodoAtual, TotalAtual and ExibirAtual handlers. Atualiza logs and
        /// rethrows, so the error is caught here rather than reaching the dispatcher.
        /// </summary>
        private async void AtualizaSeIniciado()
        {
            // The exception is swallowed because an async void method would otherwise send it to
            // the dispatcher.
            try
            {
                if (Iniciado) await Atualiza();
            }
            catch (Exception)
            {
                // Atualiza has already logged the error.
            }
        }

        public void OnTotalAtualChanged() => AtualizaSeIniciado();

        public void OnExibirAtualChanged() => AtualizaSeIniciado();

        public Model.eModulo TipoModulo => Model.eModulo.RelatorioEvolucaoLinhaDoTempo;
        public string Nome => "Evolução Detalhada";
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuEvolucaoDetalhada");
        public bool PermiteFiltros => true;
        public bool TelaCheia { get; set; }

        public bool EstaProcessando { get; set; }
        public bool PermiteData => true;

        public bool TelaGrande { get; set; }

        /// <summary>
        /// A null database counts as having a result; otherwise the database needs at least one
        /// sale, so an empty Vendas gives false.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase == null || VirtualDatabase.Vendas.Any();

        public double LarguraMinimaTelaGrande { get; set; } = 800;

        public EvolucaoDetalhadaView(Database virtualDatabase, bool permiteExportar)
        {
            InitializeComponent();
            VirtualDatabase = virtualDatabase;
            PermiteCompartilhar = permiteExportar;

            this._progresso = new Progress<double>();
            this._progresso.ProgressChanged += Progresso_ProgressChanged;
        }

        private void Progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

         /// <summary>
         /// Loading order matters: the saved selections and the search reset come before the first
         /// Atualiza, and Iniciado is set only afterwards.
         /// </summary>
         private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                CarregaTiposPadroes();
                IniciaRelatorio();
                // A fresh unique string is generated on every load.
                NomeGrupoVisualizar = Guid.NewGuid().ToString();

                await Atualiza();
                
                Iniciado = true;

                Log.Information("[Evolução detalhada]: Iniciado");

                TelemetriaStorage.RegistrarEvento("Linha do tempo");
            }
            catch (Exception exception)
            {
                // Atualiza has already logged its own error and rethrown it, so a failed first
                // load is logged twice and then reported in a message box.
                Log.Error(exception, "[Evolução detalhada]: Iniciado");
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + this.Nome);
                MessageBox.Show("Desculpe, ocorreu não foi possível iniciar o módulo corretamente.\n\nSe o problema persistir, tente reinstalar o Cyreren.", "Erro ao iniciar", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                // Also set after a failure, so later selection changes still try to refresh
                // instead of staying inert.
                Iniciado = true;
            }
        }

        /// <summary>
        /// Sets only the buttons; the *Atual properties are filled when each button raises
        /// SelecaoAlterada.
        /// </summary>
        private void CarregaTiposPadroes()
        {
            var pref = Preferencias.GetPreferencias();
            BotaoSelecaoExibir.TipoSelecao = pref.Evolucao_LinhaDoTempo_Exibir;
            BotaoSelecaoPeriodo.TipoSelecao = pref.Evolucao_LinhaDoTempo_Periodo;
            BotaoSelecaoTotal.TipoSelecao = pref.Evolucao_LinhaDoTempo_Total;
        }

        private void Busca_BuscaAtualizada(object sender, EventArgs e)
        {
            ControleTabela.Busca(Busca.Valor);
        }

        private void Visualizacao_FiltrosSelecionadosAlterados(object sender, FiltrosSelecionadosRelatorioEventArgs e)
        {
            FiltrosRapidosAlterados?.Invoke(sender, e);
        }

        /// <summary>
        /// Hides the search box, unchecks the search toggle and raises FiltrosRapidosAlterados with
        /// a null argument, unlike the argumentless event args raised after each refresh.
        /// </summary>
        private void IniciaRelatorio()
        {
            CampoBuscaVisivel = false;
            CampoBuscaVisivel = false;
            Pesquisar.IsChecked = false;
            FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(null));
        }

        /// <summary>
        /// Errors are logged and rethrown, so each caller decides how to handle them;
        /// EstaProcessando is cleared in finally whatever the outcome.
        /// </summary>
        public async System.Threading.Tasks.Task Atualiza()
        {
            EstaProcessando = true;
            try
            {
                // Periods are listed once and the same list is passed to the repository, the chart
                // and the table, so all three share one set of columns.
                var periodos = PeriodoHelpers.GetPeriodosSelecionados(PeriodoAtual, VirtualDatabase).ToList();
                
                var list = await RepositorioLinhaDoTempo.GetRelatorioAsync(VirtualDatabase, ExibirAtual, periodos, TotalAtual, _progresso);
                // Cleared as soon as the data arrives, so the busy flag does not cover the chart
                // and table rebuild that follows.
                EstaProcessando = false;

                ControleGrafico.AtualizaGrafico(list, periodos, VirtualDatabase, TotalAtual, PeriodoAtual);
                await ControleTabela.AtualizaTabelaAsync(list, periodos, VirtualDatabase, TotalAtual, ExibirAtual, _progresso);

                // Raised and the preferences saved only after the chart and table have been
                // rebuilt, so a combination that throws is never stored as the next default.
                FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs());
                SalvaPreferencias();
            }
            catch (Exception e)
            {
                Log.Error(e, "[Evolução detalhada]: Erro ao atualizar");
                throw;
            }
            finally
            {
                EstaProcessando = false;
            }
        }
        
        private bool SemResultado()
        {
            return !VirtualDatabase.Vendas.Any();
        }

        /// <summary>
        /// Overwrites only the three evolution fields of the shared preferences object before
        /// saving it.
        /// </summary>
        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();
            preferencias.Evolucao_LinhaDoTempo_Exibir = ExibirAtual;
            preferencias.Evolucao_LinhaDoTempo_Periodo = PeriodoAtual;
            preferencias.Evolucao_LinhaDoTempo_Total = TotalAtual;
            preferencias.Salvar();
        }

        /// <summary>
        /// The assignment raises the property change, which leads to OnPeriodoAtualChanged and a
        /// refresh when initialised; the Total and Exibir handlers work the same way.
        /// </summary>
        private void BotaoSelecaoPeriodo_SelecaoAlterada(object sender, EventArgs e)
        {
            PeriodoAtual = BotaoSelecaoPeriodo.TipoSelecao;
        }

        private void BotaoSelecaoTotal_SelecaoAlterada(object sender, EventArgs e)
        {
            TotalAtual = BotaoSelecaoTotal.TipoSelecao;
        }

        private void BotaoSelecaoExibir_SelecaoAlterada(object sender, EventArgs e)
        {
            ExibirAtual = BotaoSelecaoExibir.TipoSelecao;
        }

        public void Dispose()
        {
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // The legend is shown only above 1300 pixels; at 1300 exactly it stays hidden.
            LegendaVisivel = ActualWidth > 1300;
        }

        private void Busca_BuscaFechada(object sender, EventArgs e)
        {
            CampoBuscaVisivel = false;
        }

        /// <summary>
        /// The null-conditional test treats an unassigned or unchecked control as no change.
        /// </summary>
        private void ExibirGraficoRelatorio_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirGraficoRelatorio?.IsChecked ?? false)
            {
                AtualizarExibicao(eTipoExibicao.GraficoERelatorio);
            }
        }

        /// <summary>
        /// Each mode sets both flags, for example Grafico gives GraficoVisivel true and
        /// RelatorioVisivel false, which also turns SeparadorVisivel off.
        /// </summary>
        private void AtualizarExibicao(eTipoExibicao tipoExibicao)
        {
            GraficoVisivel = tipoExibicao is eTipoExibicao.GraficoERelatorio or eTipoExibicao.Grafico;
            RelatorioVisivel = tipoExibicao is eTipoExibicao.GraficoERelatorio or eTipoExibicao.Relatorio;
        }

        private void ExibirGrafico_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirGrafico?.IsChecked ?? false)
            {
                AtualizarExibicao(eTipoExibicao.Grafico);
            }
        }

        private void ExibirRelatorio_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirRelatorio?.IsChecked ?? false)
            {
                AtualizarExibicao(eTipoExibicao.Relatorio);
            }
        }

        private enum eTipoExibicao
        {
            GraficoERelatorio,
            Grafico,
            Relatorio
        }

        /// <summary>
        /// Builds the sharing title from the value element's plural and the filter element's
        /// singular name, resolving the filter through GetElementoFiltro and the value through
        /// GetElemento.
        /// </summary>
        private string GetNomeModulo(eTipoSelecao filtro, eTipoSelecao valor)
        {
            var filtroElemento = ElementoFactory.GetElementoFiltro(filtro, VirtualDatabase);
            var valorElemento = ElementoFactory.GetElemento(valor, VirtualDatabase);
            return "Evolução de " + valorElemento.NomePlural + " por " + filtroElemento.NomeSingular;
        }
    }
}

namespace ValraRen.Views.Modulos.Historico.LinhaDoTempo.Visualizacoes
{
    /// <summary>
    /// Pairs a count with its text label.
    /// </summary>
    public struct TopItem
    {
        public int Quantidade { get; set; }
        public string Texto { get; set; }
    }
    
    /// <summary>
    /// One legend entry: the label, its percentage as a float and the brush it is drawn with.
    /// </summary>
    public struct ItemLegenda
    {
        public string Texto { get; set; }
        public float Percentual { get; set; }
        public System.Windows.Media.Brush Cor { get; set; }
    }
}
#pragma warning restore 1591
