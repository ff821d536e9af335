/*
 * A ranking module view that builds a ranked list of items from the virtual database for a chosen
 * selection type and value type, and shows it as a chart, a table or both. On load it takes the
 * two types from ranking module settings or from stored preferences, computes the ranking on a
 * background thread, and only then marks itself loaded. After that, changing either type
 * recomputes the ranking and writes the types back to preferences. The constructor's export flag
 * decides whether sharing is offered and how the grid copies to the clipboard, and Excel export
 * writes the table's rows to a given path.
 */
using PropertyChanged;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using static ValraRen.Helpers.ExcelHelpers;

namespace ValraRen.Views.Modulos.Desempenho.Ranking
{
    /// <summary>
    /// Interaction logic for RankingView.xaml
    /// </summary>
    public partial class RankingView : UserControl, IModulo, INotifyPropertyChanged
    {
        /// <summary>
        /// Stays false until the first load succeeds, so the type-change handlers ignore the
        /// assignments made by CarregaTipos instead of recomputing and saving preferences a second
        /// time.
        /// </summary>
        private bool _carregado;

        private readonly IConfiguracoesModulo _configuracoesModulo;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event PropertyChangedEventHandler PropertyChanged;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler DadosAtualizados;
        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public bool PermiteCompartilhar { get; private set; }

        /// <summary>
        /// Hands export to the host as a delegate that takes the destination file path.
        /// </summary>
        public Func<string, Task> CreateExcelFile => SaveExcelFile;
        public Action CopiarConteudo => () => Tabela.DataGridControl.Copiar();
        /// <summary>
        /// Lowercases both element names, for example "Ranking de x por y" for the plural name x of
        /// the selection element and the singular name y of the value element.
        /// </summary>
        public string NomeModuloCompartilhamento => $"Ranking de {ElementoSelecao.NomePlural.ToLower()} por {ElementoValor.NomeSingular.ToLower()}";
        public Database VirtualDatabase { get; private set; }
        public List<(Entidade tipo, object valor)> RankingItens { get; private set; }
        public eTipoSelecao TipoSelecao { get; set; } = eTipoSelecao.Cliente;

        public eTipoSelecao TipoValor { get; set; } = eTipoSelecao.Valor;

        /// <summary>
        /// Asks the factory again on every read, so the element always matches the current
        /// TipoSelecao and database.
        /// </summary>
        public IElementoFiltro ElementoSelecao => ElementoFactory.GetElementoFiltro(TipoSelecao,VirtualDatabase);
        public IElemento ElementoValor => ElementoFactory.GetElemento(TipoValor, VirtualDatabase);

        public DataGridClipboardCopyMode TipoCopiaDatagrid { get; set; } = DataGridClipboardCopyMode.ExcludeHeader;

        /// <summary>
        /// Sharing requires both export permission and a visible table.
        /// </summary>
        public bool CompartilharVisivel => PermiteCompartilhar && RelatorioVisivel;

        /// <summary>
        /// Indica os valores que não devem ser exibidos na tabela do Ranking,
        /// pois esses tipos só fazem sentido serem comparados em outra página
        /// </summary>
        public List<eTipoSelecao> NaoExibirValores => new List<eTipoSelecao>
        {
            eTipoSelecao.ValorMedioMes, eTipoSelecao.ValorMedioDiaSemana, eTipoSelecao.PedidosPorDiaDaSemana
        };

        public bool GraficoVisivel { get; private set; }
        public bool RelatorioVisivel { get; private set; }
        public eModulo TipoModulo => eModulo.Ranking;
        public string Nome => "Ranking";
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuRanking");

        public bool PermiteFiltros => true;

        public bool TelaCheia { get; set; }
        public bool EstaProcessando { get; set; }


        /// <summary>
        /// This overload leaves _configuracoesModulo null, so CarregaTipos falls back to stored
        /// preferences.
        /// </summary>
        public RankingView(Database database, bool permiteExportar)
        {
            InitializeComponent();

            VirtualDatabase = database;

            PermissoesCompartilhamento(permiteExportar);
        }

        public RankingView(Database database, bool permiteExportar, IConfiguracoesModulo configuracoesModulo)
        {
            InitializeComponent();

            VirtualDatabase = database;
            _configuracoesModulo = configuracoesModulo;

            PermissoesCompartilhamento(permiteExportar);
        }

        private void PermissoesCompartilhamento(bool permiteExportar)
        {
            // With export allowed, copies include the header row; otherwise the mode is None,
            // which turns off clipboard copying from the grid.
            TipoCopiaDatagrid =
                permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;

            PermiteCompartilhar = permiteExportar;
        }

        /// <summary>
        /// Being async void, this method catches every exception here, because nothing can await it
        /// to observe a failure.
        /// </summary>
        public async void OnTipoSelecaoChanged()
        {
            try
            {
                if (!_carregado) return;
                await SelecaoAlterada();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Ranking]: Erro");
                MessageBox.Show("Houve um erro ao carregar o ranking. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public async void OnTipoValorChanged()
        {
            try
            {
                if (!_carregado) return;
                await SelecaoAlterada();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Ranking]: Erro");
                MessageBox.Show("Houve um erro ao carregar o ranking. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Preferences are saved only after the ranking is recomputed; if Atualiza throws, the new
        /// types are not stored.
        /// </summary>
        private async Task SelecaoAlterada()
        {
            await Atualiza();
            SalvaPreferencias();
        }

        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Ranking]: Iniciando...");

            try
            {
                // A new GUID gives this instance a group name that no other instance shares.
                NomeGrupoRadios = Guid.NewGuid().ToString();
                CarregaTipos();
                await Atualiza();
                // Set only after the first computation succeeds; if loading fails, the flag stays
                // false and later type changes are ignored.
                _carregado = true;
                TelemetriaStorage.RegistrarEvento("Ranking"); //Envia telemetria do módulo
                Log.Information("[Ranking]: Carregado com sucesso");
            }
            catch (Exception exception)
            {
                // Unlike the type-change handlers, a load failure is only logged and the user sees
                // no message box.
                Log.Error(exception, "[Ranking]: Erro");
            }
            finally
            {
                Log.Information("[Ranking]: Finalizado");
            }
        }

        private void CarregaTipos()
        {
            // Ranking module settings take precedence over preferences, and the early return skips
            // reading preferences at all.
            if (_configuracoesModulo is ConfiguracoesModuloRanking configuracoesModuloRanking)
            {
                TipoSelecao = configuracoesModuloRanking.TipoSelecao;
                TipoValor = configuracoesModuloRanking.TipoValor;
                return;
            }

            var preferencias = Preferencias.GetPreferencias();

            TipoSelecao = preferencias.Desempenho_Ranking_TipoPesquisa;
            TipoValor = preferencias.Desempenho_Ranking_TipoValor;
        }

        public async Task Atualiza()
        {
            // The ranking is computed on a thread-pool thread to keep the UI responsive, and
            // RankingItens is assigned from that thread.
            await Task.Run(() =>
            {
                RankingItens = RankingServices.GetRanking(TipoSelecao, TipoValor, VirtualDatabase);

            });
        }

        public void Dispose()
        {
           
        }

        private void BotaoTotal_SelecaoAlterada(object sender, EventArgs e)
        {
           
        }

        public double LarguraMinimaTelaGrande { get; set; } = 800;
        public bool TelaGrande { get; set; }

        /// <summary>
        /// True when there is no database at all, or when it holds at least one sale.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase == null || VirtualDatabase.Vendas.Any();

        public bool PermiteBusca => false;

        public bool PermiteData => true;

        public string NomeGrupoRadios { get; private set; }

        /// <summary>
        /// The DataTable is built from the grid's columns and the table's list, and the using
        /// declaration disposes it once the save has been awaited.
        /// </summary>
        private async Task SaveExcelFile(string caminho)
        {
            using DataTable dataTable = Tabela.DataGridControl.ToDataTable(Tabela.Lista);

            // The predicate keeps every column except index 3; for example, columns 0, 1, 2 and 4
            // are written and 3 is skipped.
            if (GraficoVisivel) await SaveExcelFileAsync(dataTable, caminho);
            else await SaveExcelFileAsync(dataTable, caminho, coluna => coluna != 3); //Não visivel a coluna de grafico, ou seja, escondidas células que podem falhar na cópia devido a ser um controle grafico
        }

        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();
            preferencias.Desempenho_Ranking_TipoPesquisa = TipoSelecao;
            preferencias.Desempenho_Ranking_TipoValor = TipoValor;
        }

        /// <summary>
        /// The null-conditional check lets this handler run safely if Checked fires before the
        /// button field is assigned, and it acts only when the button is checked.
        /// </summary>
        private void ExibirGraficoRelatorio_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirGraficoRelatorio?.IsChecked == true)
                AtualizarExibicao(eTipoExibicao.GraficoERelatorio);
        }

        private void ExibirGrafico_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirGrafico?.IsChecked == true)
                AtualizarExibicao(eTipoExibicao.Grafico);
        }

        private void ExibirRelatorio_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirRelatorio?.IsChecked == true)
                AtualizarExibicao(eTipoExibicao.Relatorio);
        }

        private void AtualizarExibicao(eTipoExibicao tipoExibicao)
        {
            // GraficoERelatorio sets both flags to true, Grafico sets only GraficoVisivel and
            // Relatorio sets only RelatorioVisivel.
            GraficoVisivel = tipoExibicao is eTipoExibicao.GraficoERelatorio or eTipoExibicao.Grafico;
            RelatorioVisivel = tipoExibicao is eTipoExibicao.GraficoERelatorio or eTipoExibicao.Relatorio;
        }

        private void Tabela_FiltrosRapidosAlterados(object sender, FiltrosSelecionadosRelatorioEventArgs e)
        {
            // Re-raises the table's quick-filter event to subscribers of this view with the
            // original sender and arguments.
            FiltrosRapidosAlterados?.Invoke(sender, e);
        }
    }
}
