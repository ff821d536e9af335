/*
 * Builds a per-client activity report in a WPF control and shows it in a data grid with a totals
 * header over each column. AtualizaAsync runs RelatorioAtividadeClienteList.Lista on a background
 * task, using the selected activity types, and keeps every row in _repositorio.
 * CarregaRelatorioAsync then copies the rows flagged Visivel into RepositorioVisivel, and
 * CarregaTotais turns them into ColunaTotal summaries. Busca sets each row's Visivel flag from a
 * search term and reruns that filter. Column visibility follows the VirtualDatabase capability
 * flags and the percentage-column option, and grid selections are reported outward as client
 * filters.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Modulos.AberturasEPerdas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using VirtualDatabase = ValraRen.VirtualDatabase.DataModel.Database;

namespace ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes
{
    public partial class RelatorioAtividadeCliente : UserControl, IRelatorioAtividade, INotifyPropertyChanged
    {
        /// <summary>
        /// Every row from the last AtualizaAsync, hidden or not. It stays null until the first load
        /// finishes, and both Busca and PossuiResultado check for that.
        /// </summary>
        private List<RelatorioAtividadeClienteList> _repositorio;
        /// <summary>
        /// Activity types passed to Lista on each reload; AtualizaTiposSelecionadosAsync replaces
        /// them.
        /// </summary>
        private eTipoAtividade[] _tiposSelecionados;
        /// <summary>
        /// Holds the concrete ElementoTipoAtividade type because Lista receives this list; the Cast
        /// that fills it throws InvalidCastException if any element is another
        /// IElementoTipoAtividade implementation.
        /// </summary>
        private List<ElementoTipoAtividade> _tiposAtividades;

        /// <summary>
        /// Handed to Lista so the background build can report progress. Progress&lt;T&gt; raises
        /// ProgressChanged on the synchronization context captured at construction, so the
        /// constructor must run on the UI thread for Progresso to be updated there.
        /// </summary>
        private readonly Progress<double> _progresso;
        /// <summary>
        /// Used twice: Lista receives it when the rows are built, and VisibilidadeColunas uses it
        /// to decide whether the percentage columns appear.
        /// </summary>
        private readonly bool _colunasPercentual;

        /// <summary>
        /// The constructor only stores its inputs; no data is loaded until the Loaded event runs
        /// AtualizaAsync.
        /// </summary>
        public RelatorioAtividadeCliente(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase, List<IElementoTipoAtividade> tiposAtividades, eTipoAtividade[] tiposSelecionados, bool permiteExportar, bool colunasPercentual)
        {
            // Bindings in the XAML resolve against this control's own properties, such as
            // RepositorioVisivel, the *Header totals and the *Visivel flags.
            DataContext = this;

            // Must run before dataGridClientes is used below, because the grid field is assigned
            // by InitializeComponent.
            InitializeComponent();
            VirtualDatabase = virtualDatabase;

            // Cast throws at construction if any element is not an ElementoTipoAtividade.
            _tiposAtividades = tiposAtividades
                .Cast<ElementoTipoAtividade>()
                .ToList();

            _tiposSelecionados = tiposSelecionados;
            _colunasPercentual = colunasPercentual;

            _progresso = new Progress<double>();
            // Mirrors each reported value into the bindable Progresso property.
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            // With export disabled the grid's built-in copy command copies nothing. The explicit
            // export methods further down still call the grid directly.
            if (!permiteExportar)
                dataGridClientes.ClipboardCopyMode = DataGridClipboardCopyMode.None;
        }

        #region [ BINDINGS ]

        /// <summary>
        /// Raised from the grid's selection handler with one client Filtro per selected row.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        /// <summary>
        /// Raised at the end of every AtualizaAsync, after the rows and totals are in place.
        /// </summary>
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        /// <summary>
        /// Last value reported by Lista through _progresso; AtualizaAsync resets it to 0 before
        /// each load.
        /// </summary>
        public double Progresso { get; set; }
        /// <summary>
        /// True only while AtualizaAsync is building the rows and totals.
        /// </summary>
        public bool Carregando { get; set; }
        /// <summary>
        /// Rows whose Visivel flag is set, rebuilt by CarregaRelatorioAsync; the grid shows these
        /// rows and SaveExcelFile exports them.
        /// </summary>
        public List<RelatorioAtividadeClienteList> RepositorioVisivel { get; set; }
        /// <summary>
        /// Set to true only after the first load in UserControl_Loaded succeeds, so a failed load
        /// leaves the grid hidden.
        /// </summary>
        public bool DataGridVisivel { get; set; }
        public ValraRen.VirtualDatabase.DataModel.Database VirtualDatabase { get; set; }

        // Totais
        public ColunaTotal TipoHeader { get; set; }
        /// <summary>
        /// Each ColunaTotal pairs a column title with a summary for the current visible rows and is
        /// replaced as a whole by CarregaTotais. A header whose capability flag is off is never
        /// assigned there, so it keeps its earlier value, which is null at first.
        /// </summary>
        public ColunaTotal ClienteHeader { get; set; }
        public ColunaTotal ChancePerdaHeader { get; set; }
        /// <summary>
        /// Computed in CarregaTotais; this is the only visibility flag with a private setter.
        /// </summary>
        public bool ChancePerdaVisivel { get; private set; }
        public ColunaTotal DiasUltimaVendaHeader { get; set; }
        public ColunaTotal StatusHeader { get; set; }
        public ColunaTotal ValorUltimaVendaHeader { get; set; }
        public ColunaTotal DataUltimaVendaHeader { get; set; }
        public ColunaTotal DataPrimeiraVendaHeader { get; set; }
        public ColunaTotal ValorHeader { get; set; }
        public ColunaTotal ValorPercentualHeader { get; set; }
        public ColunaTotal RentabilidadeHeader { get; set; }
        public ColunaTotal RentabilidadePercentualHeader { get; set; }
        public ColunaTotal QuantidadeHeader { get; set; }
        public ColunaTotal QuantidadePercentualHeader { get; set; }
        public ColunaTotal QuilosHeader { get; set; }
        public ColunaTotal QuilosPercentualHeader { get; set; }
        public ColunaTotal LitrosHeader { get; set; }
        public ColunaTotal LitrosPercentualHeader { get; set; }
        public ColunaTotal MetrosHeader { get; set; }
        public ColunaTotal MetrosPercentualHeader { get; set; }
        public ColunaTotal Valor1Header { get; set; }
        public ColunaTotal Valor1PercentualHeader { get; set; }
        public ColunaTotal Valor2Header { get; set; }
        public ColunaTotal Valor2PercentualHeader { get; set; }
        public ColunaTotal Valor3Header { get; set; }
        public ColunaTotal Valor3PercentualHeader { get; set; }
        public ColunaTotal Valor4Header { get; set; }
        public ColunaTotal Valor4PercentualHeader { get; set; }
        public ColunaTotal Valor5Header { get; set; }
        public ColunaTotal Valor5PercentualHeader { get; set; }
        public ColunaTotal PedidosHeader { get; set; }
        public ColunaTotal PedidosPercentualHeader { get; set; }
        public ColunaTotal ProdutosHeader { get; set; }
        public ColunaTotal MargemHeader { get; set; }
        public ColunaTotal TicketMedioHeader { get; set; }
        public ColunaTotal FrequenciaHeader { get; set; }
        public ColunaTotal TempoDeVidaHeader { get; set; }
        public ColunaTotal RepresentantesHeader { get; set; }
        public ColunaTotal UltimoRepresentanteHeader { get; set; }
        public ColunaTotal CNPJHeader { get; set; }
        public ColunaTotal EnderecoHeader { get; set; }
        public ColunaTotal BairroHeader { get; set; }
        public ColunaTotal CidadeHeader { get; set; }
        public ColunaTotal EstadoHeader { get; set; }
        public ColunaTotal CEPHeader { get; set; }
        public ColunaTotal TelefoneHeader { get; set; }
        public ColunaTotal EmailHeader { get; set; }
        public ColunaTotal ObservacoesHeader { get; set; }

        /// <summary>
        /// The column flags start as true so every column shows before VisibilidadeColunas runs
        /// after the first load.
        /// </summary>
        public bool TipoVisivel { get; set; } = true;
        public bool ClienteVisivel { get; set; } = true;
        public bool DiasUltimaVendaVisivel { get; set; } = true;
        public bool StatusVisivel { get; set; } = true;
        public bool ValorUltimaVendaVisivel { get; set; } = true;
        public bool DataUltimaVendaVisivel { get; set; } = true;
        public bool DataPrimeiraVendaVisivel { get; set; } = true;
        public bool ValorVisivel { get; set; } = true;
        public bool ValorPercentualVisivel { get; set; } = true;
        public bool RentabilidadeVisivel { get; set; } = true;
        public bool RentabilidadePercentualVisivel { get; set; } = true;
        /// <summary>
        /// Unlike most flags this one starts false, so the quantity percentage column stays hidden
        /// until VisibilidadeColunas finds the percentage option on.
        /// </summary>
        public bool QuantidadePercentualVisivel { get; set; }
        public bool QuilosVisivel { get; set; } = true;
        public bool QuilosPercentualVisivel { get; set; } = true;
        public bool LitrosVisivel { get; set; } = true;
        public bool LitrosPercentualVisivel { get; set; } = true;
        public bool MetrosVisivel { get; set; } = true;
        public bool MetrosPercentualVisivel { get; set; } = true;
        public bool Valor1Visivel { get; set; } = true;
        public bool Valor1PercentualVisivel { get; set; } = true;
        public bool Valor2Visivel { get; set; } = true;
        public bool Valor2PercentualVisivel { get; set; } = true;
        public bool Valor3Visivel { get; set; } = true;
        public bool Valor3PercentualVisivel { get; set; } = true;
        public bool Valor4Visivel { get; set; } = true;
        public bool Valor4PercentualVisivel { get; set; } = true;
        public bool Valor5Visivel { get; set; } = true;
        public bool Valor5PercentualVisivel { get; set; } = true;
        /// <summary>
        /// Starts false like QuantidadePercentualVisivel and depends only on the percentage option.
        /// </summary>
        public bool PedidosPercentualVisivel { get; set; }
        public bool MargemVisivel { get; set; } = true;
        public bool TicketMedioVisivel { get; set; } = true;
        public bool TempoDeVidaVisivel { get; set; } = true;
        public bool RepresentantesVisivel { get; set; } = true;
        public bool CNPJVisivel { get; set; } = true;
        public bool CidadeVisivel { get; set; } = true;
        public bool EstadoVisivel { get; set; } = true;
        public bool CEPVisivel { get; set; } = true;
        public bool TelefoneVisivel { get; set; } = true;
        public bool EmailVisivel { get; set; } = true;
        public bool ObservacoesVisivel { get; set; } = true;

        #endregion

        #region [ RELATÓRIO ]

        /// <summary>
        /// Used as the report title and in the log messages written when loading succeeds or fails.
        /// </summary>
        public string Nome => "Relatório de atividade de clientes";
        public eTipo TipoFiltro => eTipo.Cliente;
        public bool PermiteBusca => true;
        /// <summary>
        /// Reports a result while _repositorio is still null, so nothing reads as empty during the
        /// first load. After loading it becomes false only when the full list is empty; a search
        /// that hides every row does not change it.
        /// </summary>
        public bool PossuiResultado => _repositorio == null || _repositorio.Any();
        public bool PainelVisivel { get; set; }
        public bool PossuiPainel => false;

        public bool PermiteVisualizarDetalheCliente => true;

        public event PropertyChangedEventHandler PropertyChanged;

        private void _progresso_ProgressChanged(object sender, double e)
            => Progresso = e;

        /// <summary>
        /// Runs the Visivel filter on the thread pool and then builds the totals back on the
        /// calling context. filtrado is true when at least one row is hidden. For example, 120 rows
        /// with 20 hidden by a search gives 100 visible rows and filtrado true.
        /// </summary>
        private async Task CarregaRelatorioAsync()
        {
            RepositorioVisivel = await Task.Run(() => _repositorio.Where(r => r.Visivel).ToList());
            CarregaTotais(RepositorioVisivel, RepositorioVisivel.Count != _repositorio.Count);
        }

        /// <summary>
        /// Assigns a header summary for each column from the visible rows. Value, profit and the
        /// five numbered values are only summed when the database has them, and a percentage
        /// summary is a fixed 100% unless the list is filtered.
        /// </summary>
        private void CarregaTotais(List<RelatorioAtividadeClienteList> repositorioVisivel, bool filtrado)
        {
            ArgumentNullExceptionExtensions.ThrowIfNull(repositorioVisivel, VirtualDatabase);

            var quantidadeClientes = repositorioVisivel.Count;
            // When the database has no value data the sum is skipped and 0 is used, which also
            // feeds the ticket and margin calculations.
            var valorVendido = VirtualDatabase.PossuiValor ? repositorioVisivel.Sum(r => r.Valor) : 0;
            var rentabilidade = VirtualDatabase.PossuiRentabilidade ? repositorioVisivel.Sum(r => r.Rentabilidade) : 0;
            var pedidos = repositorioVisivel.Sum(r => r.Pedidos);
            var quantidadeVendida = repositorioVisivel.Sum(r => r.Quantidade);

            // Uses the plural description when more than one client is visible, so 0 and 1 both
            // take the singular form.
            var descricaoTipo = VirtualDatabase.DescricaoTipo(eTipo.Cliente, quantidadeClientes > 1).ToLower();
            ClienteHeader = new ColunaTotal("Cliente", $"{quantidadeClientes.FormatAsNumeric()} {descricaoTipo}");
            ChancePerdaHeader = new ColunaTotal("Chance de perda", "-", eEstiloTotalColuna.Percentual);
            // The loss-chance column appears only when the selected end date equals the end of the
            // permitted period and value data exists.
            ChancePerdaVisivel = VirtualDatabase.DataFinalSelecionada == VirtualDatabase.PeriodoPermitido.Final && VirtualDatabase.PossuiValor;

            // Counts distinct activity types among the visible rows: 3 gives "3 tipos" and 1 gives
            // "1 tipo".
            var tipos = repositorioVisivel.Select(r => r.Tipo).Distinct().Count();
            var tipo = "Atividade";
            TipoHeader = new ColunaTotal(tipo, $"{tipos} tipo{(tipos > 1 ? "s" : "")}");

            StatusHeader = new ColunaTotal("Status", "-");

            // Assigned only with value data, which matches ValorUltimaVendaVisivel in
            // VisibilidadeColunas.
            if (VirtualDatabase.PossuiValor)
                ValorUltimaVendaHeader = new ColunaTotal("Valor da última venda", "-", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

            // Max and Min on an empty sequence of DateTime throw InvalidOperationException, so an
            // empty list takes the "-" branch instead.
            if (repositorioVisivel != null &&
                repositorioVisivel.Count > 0)
            {
                // The header shows the latest last-sale date among visible rows, and the next
                // block shows the earliest first-sale date.
                var dataUltimaVenda = repositorioVisivel.Max(r => r.DataUltimaVenda);
                DataUltimaVendaHeader = new ColunaTotal("Data da última venda", dataUltimaVenda.ToShortDateString(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                var dataPrimeiraVenda = repositorioVisivel.Min(r => r.DataPrimeiraVenda);
                DataPrimeiraVendaHeader = new ColunaTotal("Data da primeira venda", dataPrimeiraVenda.ToShortDateString(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            }
            else
            {
                DataUltimaVendaHeader = new ColunaTotal("Data da última venda", "-", eEstiloTotalColuna.Texto, eCorDestaque.Valor);
                DataPrimeiraVendaHeader = new ColunaTotal("Data da primeira venda", "-", eEstiloTotalColuna.Texto, eCorDestaque.Valor);
            }

            DiasUltimaVendaHeader = new ColunaTotal("Última venda há (dias)", "-", eEstiloTotalColuna.Numerico);

            if (VirtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor total", valorVendido.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                // Unfiltered lists show 100% directly. Filtered lists add up the rows' own shares,
                // so rows at 0.25 and 0.10 give 35%.
                var valorPercentual = filtrado ? repositorioVisivel.Sum(r => r.ValorPercentual) : 1f;
                ValorPercentualHeader = new ColunaTotal("% Valor", valorPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

                // Ticket is computed from the total value and total orders of the visible rows by
                // CalculadoraKPI.
                var ticketMedio = CalculadoraKPI.TicketMedio(valorVendido, pedidos);
                TicketMedioHeader = new ColunaTotal("Ticket médio", ticketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            var frequenciaMedia = filtrado ? 0 : CalculadoraKPI.FrequenciaCompraEmDias(VirtualDatabase);
            FrequenciaHeader = new ColunaTotal("Compra a cada quantos dias", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            if (VirtualDatabase.PossuiRentabilidade)
            {
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", rentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var rentabilidadePercentual = filtrado ? repositorioVisivel.Sum(r => r.RentabilidadePercentual) : 1f;
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", rentabilidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor && VirtualDatabase.PossuiRentabilidade)
            {
                // Margin is shown only when both value and profit exist, because it needs both
                // sums.
                var margemMedia = CalculadoraKPI.Margem(valorVendido, rentabilidade);
                MargemHeader = new ColunaTotal("Margem", margemMedia.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            QuantidadeHeader = new ColunaTotal("Quantidade", quantidadeVendida.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            // Unlike the value and unit blocks, quantity and its percentage are always built,
            // whatever the database flags say.
            float quantidadePercentual = filtrado ? repositorioVisivel.Sum(r => r.QuantidadePercentual) : 1f;
            QuantidadePercentualHeader = new ColunaTotal("% Quantidade", quantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            // Litres, kilos and metres follow the same pattern. The column title comes from the
            // database's plural description and is reused with a "%" prefix for the percentage
            // header, and totals show two decimals.
            if (VirtualDatabase.PossuiLitros)
            {
                var descricao = VirtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                var litros = repositorioVisivel.Sum(r => r.Litros);
                LitrosHeader = new ColunaTotal(descricao, litros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var litrosPercentual = filtrado ? repositorioVisivel.Sum(r => r.LitrosPercentual) : 1f;
                LitrosPercentualHeader = new ColunaTotal($"% {descricao}", litrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiQuilos)
            {
                var descricao = VirtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                var quilos = repositorioVisivel.Sum(r => r.Quilos);
                QuilosHeader = new ColunaTotal(descricao, quilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var quilosPercentual = filtrado ? repositorioVisivel.Sum(r => r.QuilosPercentual) : 1f;
                QuilosPercentualHeader = new ColunaTotal($"% {descricao}", quilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiMetros)
            {
                var descricao = VirtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                var metros = repositorioVisivel.Sum(r => r.Metros);
                MetrosHeader = new ColunaTotal(descricao, metros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var metrosPercentual = filtrado ? repositorioVisivel.Sum(r => r.MetrosPercentual) : 1f;
                MetrosPercentualHeader = new ColunaTotal($"% {descricao}", metrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // The five numbered value measures repeat the unit pattern but format their totals as
            // money.
            if (VirtualDatabase.PossuiValor1)
            {
                var descricao = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                var valor1 = repositorioVisivel.Sum(r => r.Valor1);
                Valor1Header = new ColunaTotal(descricao, valor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor1Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor1Percentual) : 1f;
                Valor1PercentualHeader = new ColunaTotal($"% {descricao}", valor1Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor2)
            {
                var descricao = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                var valor2 = repositorioVisivel.Sum(r => r.Valor2);
                Valor2Header = new ColunaTotal(descricao, valor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor2Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor2Percentual) : 1f;
                Valor2PercentualHeader = new ColunaTotal($"% {descricao}", valor2Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor3)
            {
                var descricao = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                var valor3 = repositorioVisivel.Sum(r => r.Valor3);
                Valor3Header = new ColunaTotal(descricao, valor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor3Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor3Percentual) : 1f;
                Valor3PercentualHeader = new ColunaTotal($"% {descricao}", valor3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor4)
            {
                var descricao = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                var valor4 = repositorioVisivel.Sum(r => r.Valor4);
                Valor4Header = new ColunaTotal(descricao, valor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor4Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor4Percentual) : 1f;
                Valor4PercentualHeader = new ColunaTotal($"% {descricao}", valor4Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor5)
            {
                var descricao = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                var valor5 = repositorioVisivel.Sum(r => r.Valor5);
                Valor5Header = new ColunaTotal(descricao, valor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor5Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor5Percentual) : 1f;
                Valor5PercentualHeader = new ColunaTotal($"% {descricao}", valor5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // The last argument gives the column its explanation: days between the client's first
            // and last sale.
            TempoDeVidaHeader = new ColunaTotal("Tempo de vida (em dias)", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI, "Dias entre a primeira e última venda do cliente");

            PedidosHeader = new ColunaTotal("Pedidos", pedidos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            var pedidoPercentual = filtrado ? repositorioVisivel.Sum(r => r.PedidosPercentual) : 1f;
            PedidosPercentualHeader = new ColunaTotal("% Pedidos", pedidoPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);

            // Counts every product in VirtualDatabase, not just those of the visible rows, so
            // searching does not change this total.
            var produtos = VirtualDatabase.Produtos.Count();
            ProdutosHeader = new ColunaTotal("Produtos", produtos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            RepresentantesHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoPlural(eTipo.Representante), "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            UltimoRepresentanteHeader = new ColunaTotal("Último representante", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            CNPJHeader = new ColunaTotal("CNPJ", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            EnderecoHeader = new ColunaTotal("Endereço", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            BairroHeader = new ColunaTotal("Bairro", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            // Distinct cities and states are counted over the visible rows only, with singular or
            // plural wording chosen the same way as for clients.
            var cidades = repositorioVisivel.Select(r => r.Cidade).Distinct().Count();
            CidadeHeader = new ColunaTotal("Cidade", $"{cidades.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(eTipo.Cidade, cidades > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            var estados = repositorioVisivel.Select(r => r.Estado).Distinct().Count();
            EstadoHeader = new ColunaTotal("Estado", $"{estados.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(eTipo.Estado, estados > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            CEPHeader = new ColunaTotal("CEP", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            TelefoneHeader = new ColunaTotal("Telefone", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            EmailHeader = new ColunaTotal("Email", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            ObservacoesHeader = new ColunaTotal("Observações", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        }

        /// <summary>
        /// Shows each measure column only when the database has that measure. Its percentage column
        /// also needs the constructor's percentage option. It runs only from UserControl_Loaded,
        /// after the first load.
        /// </summary>
        private void VisibilidadeColunas()
        {
            // Ticket average depends on value data alone, so it shares the value column's flag.
            ValorVisivel = TicketMedioVisivel = this.VirtualDatabase.PossuiValor;
            ValorUltimaVendaVisivel = this.VirtualDatabase.PossuiValor;
            ValorPercentualVisivel = this.VirtualDatabase.PossuiValor && _colunasPercentual;
            RentabilidadeVisivel = this.VirtualDatabase.PossuiRentabilidade;
            RentabilidadePercentualVisivel = this.VirtualDatabase.PossuiRentabilidade && _colunasPercentual;
            QuantidadePercentualVisivel = _colunasPercentual;
            MargemVisivel = this.VirtualDatabase.PossuiValor && this.VirtualDatabase.PossuiRentabilidade;
            LitrosVisivel = this.VirtualDatabase.PossuiLitros;
            LitrosPercentualVisivel = this.VirtualDatabase.PossuiLitros && _colunasPercentual;
            QuilosVisivel = this.VirtualDatabase.PossuiQuilos;
            QuilosPercentualVisivel = this.VirtualDatabase.PossuiQuilos && _colunasPercentual;
            MetrosVisivel = this.VirtualDatabase.PossuiMetros;
            MetrosPercentualVisivel = this.VirtualDatabase.PossuiMetros && _colunasPercentual;
            Valor1Visivel = this.VirtualDatabase.PossuiValor1;
            Valor1PercentualVisivel = this.VirtualDatabase.PossuiValor1 && _colunasPercentual;
            Valor2Visivel = this.VirtualDatabase.PossuiValor2;
            Valor2PercentualVisivel = this.VirtualDatabase.PossuiValor2 && _colunasPercentual;
            Valor3Visivel = this.VirtualDatabase.PossuiValor3;
            Valor3PercentualVisivel = this.VirtualDatabase.PossuiValor3 && _colunasPercentual;
            Valor4Visivel = this.VirtualDatabase.PossuiValor4;
            Valor4PercentualVisivel = this.VirtualDatabase.PossuiValor4 && _colunasPercentual;
            Valor5Visivel = this.VirtualDatabase.PossuiValor5;
            Valor5PercentualVisivel = this.VirtualDatabase.PossuiValor5 && _colunasPercentual;
            PedidosPercentualVisivel = _colunasPercentual;
        }

        /// <summary>
        /// Runs the first load, then sets column visibility, then shows the grid. Because the
        /// method is async void, exceptions are caught here; otherwise they would reach the
        /// dispatcher. A failure is logged and leaves the grid hidden.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                await AtualizaAsync();
                VisibilidadeColunas();
                DataGridVisivel = true;

                Serilog.Log.Information(Nome);
                TelemetriaStorage.RegistrarEvento("Relatório de atividade por cliente");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "Erro ao carregar módulo {Nome}", Nome);
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
            }
        }

        /// <summary>
        /// Does nothing before the first load. An empty or blank term makes every row visible
        /// again. Otherwise each row is tested by BuscaHelper against the text of its properties
        /// marked PesquisavelNaView, with null values read as empty strings.
        /// </summary>
        public async void Busca(string termo)
        {
            if (_repositorio == null) return;

            if (string.IsNullOrWhiteSpace(termo))
            {
                foreach (var item in _repositorio)
                    item.Visivel = true;
            }
            else
            {
                // This Where is lazy, so the attribute check runs again for every row enumerated
                // below.
                var propriedadesPesquisaveis = typeof(RelatorioAtividadeClienteList).GetProperties()
                                    .Where(p => Attribute.IsDefined(p, typeof(PesquisavelNaView)));

                var busca = new BuscaHelper(termo);
                foreach (var item in _repositorio)
                {
                    var valores = propriedadesPesquisaveis.Select(x => x.GetValue(item)?.ToString() ?? "").ToArray();
                    item.Visivel = busca.EhVisivel(valores);
                }
            }

            // Recomputes RepositorioVisivel and the totals from the new flags before any selection
            // is made.
            await CarregaRelatorioAsync();
            // Selecting every matched row fires dataGridClientes_SelectionChanged, so the matches
            // become the active client filters. An empty term leaves the selection unchanged.
            if (!string.IsNullOrWhiteSpace(termo))
                dataGridClientes.SelectAll();
        }

        public string GetCSVContent()
            => dataGridClientes.GetCSVFromObject();

        /// <summary>
        /// Turns each selected row into a client Filtro with its ID and name and publishes the
        /// list, which is empty when nothing is selected.
        /// </summary>
        private void dataGridClientes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var filtrosSelecionados = dataGridClientes.SelectedItems
                                   .Cast<RelatorioAtividadeClienteList>()
                                   .Select(item => new Filtro(eTipo.Cliente, item.ClienteID, item.Cliente));
            FiltrosSelecionadosAlterados(this, new FiltrosSelecionadosRelatorioEventArgs(filtrosSelecionados.ToList()));
        }

        #endregion

        #region [ DADOS ]

        /// <summary>
        /// Resets progress and sets the loading flag first. It then builds the full row list on the
        /// thread pool and runs the visibility filter and totals. Only then does it clear the flag
        /// and raise DadosAtualizados, so listeners see finished data.
        /// </summary>
        public async Task AtualizaAsync()
        {
            Progresso = 0;
            Carregando = true;

            // The assignment to _repositorio happens on the background thread;
            // CarregaRelatorioAsync reads it only after this await completes.
            await Task.Run(() => _repositorio = RelatorioAtividadeClienteList.Lista(VirtualDatabase, _tiposSelecionados, _tiposAtividades, _progresso, _colunasPercentual).ToList());
            await CarregaRelatorioAsync();

            Carregando = false;
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        #endregion

        #region [ EXPORT TASKS ]

        /// <summary>
        /// Copies through the grid's own helper rather than the grid's copy command.
        /// </summary>
        public void CopiarConteudoParaAreaDeTransferencia()
            => dataGridClientes.Copiar();

        /// <summary>
        /// Builds the table from the grid's columns and RepositorioVisivel, so rows hidden by a
        /// search are left out of the spreadsheet.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
            => await ExcelHelpers.SaveExcelFileAsync(dataGridClientes.ToDataTable(RepositorioVisivel), caminho);

        /// <summary>
        /// Replaces the selected types and the type list, then does a full reload. The column
        /// visibility set after the first load is not recomputed here.
        /// </summary>
        public async Task AtualizaTiposSelecionadosAsync(eTipoAtividade[] tiposSelecionados, List<IElementoTipoAtividade> tiposAtividades)
        {
            _tiposSelecionados = tiposSelecionados;
            _tiposAtividades = tiposAtividades
                           .Cast<ElementoTipoAtividade>()
                           .ToList();

            await AtualizaAsync();
        }

        #endregion
    }
}
