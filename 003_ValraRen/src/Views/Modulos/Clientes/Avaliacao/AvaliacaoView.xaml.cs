/*
 * Hosts a client evaluation report, built as one of two implementations, and exposes the flags and
 * actions its XAML and host bind to. The constructor stores the export flag and the database. Only
 * when `database.PossuiValor` is true does it build a report. On load it restores the panel flag
 * from preferences, rebuilds the report, refreshes it, sets the grid copy mode and records a
 * telemetry event; any error is logged instead of rethrown. Client selections raised by the report
 * are kept as IDs and re-raised to the host as quick filters, and unloading writes the panel flag
 * back to preferences.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ValraRen.Model;
using PropertyChanged;
using ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios;
using ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios.Inteligente;
using ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios.RFV;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.Simple;
using Cyreren.Services.Model;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;
using Database = ValraRen.VirtualDatabase.DataModel.Database;
using Serilog;

namespace ValraRen.Views.Modulos.Clientes.Avaliacao
{
    /// <summary>
    ///     Interação lógica para AvaliacaoView.xaml
    /// </summary>
    public partial class AvaliacaoView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        /// <summary>
        /// Stays null unless `IniciaRelatorio` has run, which only happens when `PossuiPermissao`
        /// is true, so members that use it check for null first.
        /// </summary>
        public IRelatorioAvaliacao Relatorio { get; private set; }

        public DataGridClipboardCopyMode TipoCopiaDatagrid { get; set; }

        public bool DataGridVisivel { get; set; }

        public bool BuscaVisivel { get; set; }

        public bool PossuiPermissao { get; private set; }

        public bool PainelVisivel { get; set; }

        /// <summary>
        /// Starts as an empty array rather than null and is replaced as a whole on each selection
        /// event.
        /// </summary>
        public int[] ClientesSelecionados { get; private set; } = Array.Empty<int>();

        /// <summary>
        /// A new GUID per instance unless set in an initializer, so separate views get distinct
        /// group names.
        /// </summary>
        public string GroupName { get; init; } = Guid.NewGuid().ToString();

        public bool PermiteCompartilhar { get; private set; }

        /// <summary>
        /// Null while there is no report; otherwise a delegate bound to whichever report is current
        /// when the property is read.
        /// </summary>
        public Func<string, Task> CreateExcelFile => Relatorio is null ? null : Relatorio.SaveExcel;

        public Action CopiarConteudo => Relatorio is null ? null : Relatorio.CopiarDataGrid;

        #region IModulo

        public Database VirtualDatabase { get; init; }

        public string NomeModuloCompartilhamento => "Relatório de avaliação de clientes";
        public eModulo TipoModulo => eModulo.Avaliacao;
        public string Nome => "Avaliação";
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuAvaliacao");

        public bool PermiteFiltros => true;

        public bool TelaCheia { get; set; }

        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;

        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;

        public event EventHandler DadosAtualizados;

        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;

        public bool EstaProcessando { get; set; }
        /// <summary>
        /// Does nothing without a report; the search bar is hidden only after the report's refresh
        /// finishes, so a throwing refresh leaves `BuscaVisivel` unchanged.
        /// </summary>
        public async Task Atualiza()
        {
            if (Relatorio == null)
            {
                return;
            }

            await Relatorio.Atualiza();
            BuscaVisivel = false;

        }

        public bool PermiteBusca => false;

        public bool PermiteData => true;

        public bool TelaGrande { get; set; }

        public double LarguraMinimaTelaGrande { get; set; } = 800;

        #endregion
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// When `database.PossuiValor` is false, no report is created and `Relatorio`,
        /// `CreateExcelFile` and `CopiarConteudo` stay null.
        /// </summary>
        public AvaliacaoView(Database database, bool permiteExportar)
        {
            InitializeComponent();

            PermiteCompartilhar = permiteExportar;

            PossuiPermissao = database.PossuiValor;
            VirtualDatabase = database;

            if (!PossuiPermissao)
            {
                return;
            }
            IniciaRelatorio(eTipoRelatorioAvaliacao.Inteligente);
        }

        /// <summary>
        /// Both implementations get the same parameters built from this view's database and share
        /// flag; any other enum value throws `NotImplementedException`. The selection handler is
        /// attached to each newly built report.
        /// </summary>
        private void IniciaRelatorio(eTipoRelatorioAvaliacao tipo)
        {
            var parametros = new RelatorioAvaliacaoParams
            {
                VirtualDatabase = VirtualDatabase,
                PermiteCompartilhar = PermiteCompartilhar
            };

            Relatorio = tipo switch
            {
                eTipoRelatorioAvaliacao.Inteligente => new Inteligente(parametros),
                eTipoRelatorioAvaliacao.RFV         => new RFV(parametros),
                _                                   => throw new NotImplementedException()
            };

            Relatorio.ClientesSelecionados += Relatorio_ClientesSelecionados;
        }

        /// <summary>
        /// Being an async void event handler, it catches every exception itself and logs it, so
        /// nothing propagates back to the caller.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Avaliação]: Iniciando...");
            try
            {
                PainelVisivel = Preferencias.GetPreferencias().Avaliacao_PainelVisivel;

                // With permission, on every load this replaces whatever report the constructor created
                // with an RFV report, then refreshes it.
                if (PossuiPermissao)
                {
                    IniciaRelatorio(eTipoRelatorioAvaliacao.RFV);
                }
                await Atualiza();

                // Copying rows with headers is enabled only when sharing is allowed; otherwise
                // grid copying is turned off.
                TipoCopiaDatagrid = PermiteCompartilhar
                    ? DataGridClipboardCopyMode.IncludeHeader
                    : DataGridClipboardCopyMode.None;

                TelemetriaStorage.RegistrarEvento("Avaliação");

                Log.Information("[Avaliação]: Carregado com sucesso");
            }
            catch (Exception exception)
            {
                Log.Error(exception, "[Avaliação]: Erro");
            }
            finally
            {
                Log.Information("[Avaliação]: Finalizado");
            }
        }

        /// <summary>
        /// For example, selecting clients with IDs 5 and 9 sets `ClientesSelecionados` to [5, 9]
        /// and raises one event carrying two `Cliente` filters, each with that ID and name.
        /// </summary>
        private void Relatorio_ClientesSelecionados(object sender, ClientesSelecionadosEventArgs e)
        {
            ClientesSelecionados = e.Clientes.Select(cliente => cliente.ID).ToArray();
            FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs
            {
                Filtros = e.Clientes.Select(cliente => new Filtro(eTipo.Cliente, cliente.ID, cliente.Nome)).ToList()
            });
        }
        public void Dispose()
        {
        }

        private void Busca_BuscaAtualizada(object sender, EventArgs e)
        {
            // Passes the search control's current value straight to the active report.
            Relatorio.Busca(Busca.Valor);
        }

        private void PainelCliente_AdicionarAba(object sender, AdicionarAbaEventArgs e)
        {
            // Re-raises with the original sender, so the host sees the panel as the source.
            AdicionarAba?.Invoke(sender, e);
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            // Saved on unload so the next load restores the same panel state.
            Preferencias.GetPreferencias().Avaliacao_PainelVisivel = PainelVisivel;
        }

        private void Busca_BuscaFechada(object sender, EventArgs e)
        {
            BuscaVisivel = false;
        }

        private void PainelClienteControl_BotaoFecharClicado(object sender, EventArgs e)
        {
            PainelVisivel = false;
        }
    }
}
