/*
 * Shows a client ABC-curve report grouped by classification in a WPF DataGrid. The control is its
 * own DataContext, so the grid binds directly to the properties below. On load, AtualizaAsync asks
 * CurvaABCService to classify clients using the ClasseA/B/C limits and the ClassificarPor measure.
 * It then builds the rows on a worker thread while reporting progress, keeps only rows marked
 * Visivel, computes the header totals and bolds the column of the chosen measure. Selecting rows
 * turns the chosen classes back into one filter per client and raises
 * FiltrosSelecionadosAlterados; the grid can also be copied, exported as CSV or saved as an Excel
 * file.
 */
using PropertyChanged;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using ValraRen.Storages;
using ValraRen.Views.Controls.PopupSelecao;
using System.Windows.Media;
using FontFamily = System.Windows.Media.FontFamily;
using System.Windows.Controls;
using Cyreren.Services.Model;
using ValraRen.Helpers;

namespace ValraRen.Views.Modulos.Clientes.CurvaABC.Visualizacoes
{
    /// <summary>
    /// Interaction logic for RelatorioCurvaABCClienteStatus.xaml
    /// </summary>
    public partial class RelatorioCurvaABCClienteStatus : UserControl, IRelatorioCurvaABC, INotifyPropertyChanged
    {
        /// <summary>
        /// Every row produced by the last load, visible or not; RepositorioVisivel is its subset
        /// whose Visivel is true. Null until the first AtualizaAsync has built it.
        /// </summary>
        private List<RelatorioCurvaABCClienteStatusList> _repositorio;
        /// <summary>
        /// Created in the constructor, which runs on the UI thread, so Progress&lt;T&gt; posts each
        /// report back to that thread and Progresso can be set from the handler while the rows are
        /// built inside Task.Run.
        /// </summary>
        private readonly Progress<double> _progresso;

        /// <summary>
        /// Reports built here act on clients, matching the client filters emitted when rows are
        /// selected.
        /// </summary>
        public eTipo TipoFiltro => eTipo.Cliente;
        public bool PermiteBusca => false;
        public string Nome => "Relatório de curva ABC por status";

        /// <summary>
        /// Class limits passed unchanged to CurvaABCService both on load and on selection, so both
        /// calls classify the same way as long as these and ClassificarPor are not changed in
        /// between.
        /// </summary>
        public int ClasseA { get; set; }
        public int ClasseB { get; set; }
        public int ClasseC { get; set; }
        /// <summary>
        /// Measure used for classification; DestacaColunaPrincipal also uses it to pick the one
        /// column drawn in bold.
        /// </summary>
        public eTipoSelecao ClassificarPor { get; set; }

        public Database VirtualDatabase { get; set; }
        public double Progresso { get; set; }
        /// <summary>
        /// True only from the start of row building until the totals are done in AtualizaAsync; the
        /// service call that comes first runs with Carregando still false.
        /// </summary>
        public bool Carregando { get; private set; }
        public List<RelatorioCurvaABCClienteStatusList> RepositorioVisivel { get; private set; }
        /// <summary>
        /// Set to true only after a load completes without error, so a failed load keeps the grid
        /// hidden.
        /// </summary>
        public bool DataGridVisivel { get; set; }
        public bool ExibirPercentuais { get; set; }
        /// <summary>
        /// Header cells of the grid columns, each a title plus a formatted total set by
        /// CarregaTotais. A header whose data flag is off is not assigned, so it keeps its previous
        /// value, or null before the first load.
        /// </summary>
        public ColunaTotal TipoHeader { get; set; }
        public ColunaTotal ClientesHeader { get; set; }
        public ColunaTotal PercentualClientesHeader { get; set; }
        public ColunaTotal ValorHeader { get; set; }
        public ColunaTotal PercentualValorHeader { get; set; }
        public ColunaTotal ValorMedioClienteHeader { get; set; }
        public ColunaTotal RentabilidadeHeader { get; set; }
        public ColunaTotal PercentualRentabilidadeHeader { get; set; }
        public ColunaTotal RentabilidadeMediaClienteHeader { get; set; }
        public ColunaTotal QuantidadeHeader { get; set; }
        public ColunaTotal PercentualQuantidadeHeader { get; set; }
        public ColunaTotal QuantidadeMediaClienteHeader { get; set; }
        public ColunaTotal QuilosHeader { get; set; }
        public ColunaTotal PercentualQuilosHeader { get; set; }
        public ColunaTotal MediaQuilosClientesHeader { get; set; }
        public ColunaTotal LitrosHeader { get; set; }
        public ColunaTotal PercentualLitrosHeader { get; set; }
        public ColunaTotal MediaLitrosClienteHeader { get; set; }
        public ColunaTotal MetrosHeader { get; set; }
        public ColunaTotal PercentualMetrosHeader { get; set; }
        public ColunaTotal MediaMetrosClienteHeader { get; set; }
        public ColunaTotal Valor1Header { get; set; }
        public ColunaTotal PercentualValor1Header { get; set; }
        public ColunaTotal MediaValor1ClienteHeader { get; set; }
        public ColunaTotal Valor2Header { get; set; }
        public ColunaTotal PercentualValor2Header { get; set; }
        public ColunaTotal MediaValor2ClienteHeader { get; set; }
        public ColunaTotal Valor3Header { get; set; }
        public ColunaTotal PercentualValor3Header { get; set; }
        public ColunaTotal MediaValor3ClienteHeader { get; set; }
        public ColunaTotal Valor4Header { get; set; }
        public ColunaTotal PercentualValor4Header { get; set; }
        public ColunaTotal MediaValor4ClienteHeader { get; set; }
        public ColunaTotal Valor5Header { get; set; }
        public ColunaTotal PercentualValor5Header { get; set; }
        public ColunaTotal MediaValor5ClienteHeader { get; set; }
        /// <summary>
        /// Column visibility rules: each measure column shows only when the database reports that
        /// measure, and each percentage column also needs ExibirPercentuais. A null VirtualDatabase
        /// hides them all. The client and quantity percentages depend only on ExibirPercentuais.
        /// </summary>
        public bool PercentualClientesVisivel => ExibirPercentuais;
        public bool ValorVisivel => VirtualDatabase?.PossuiValor ?? false;
        public bool PercentualValorVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor ?? false);
        public bool ValorMedioClienteVisivel => VirtualDatabase?.PossuiValor ?? false;
        public bool RentabilidadeVisivel => VirtualDatabase?.PossuiRentabilidade ?? false;
        public bool PercentualRentabilidadeVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiRentabilidade ?? false);
        public bool RentabilidadeMediaClienteVisivel => VirtualDatabase?.PossuiRentabilidade ?? false;
        public bool PercentualQuantidadeVisivel => ExibirPercentuais;
        public bool QuilosVisivel => VirtualDatabase?.PossuiQuilos ?? false;
        public bool PercentualQuilosVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiQuilos ?? false);
        public bool MediaQuilosClientesVisivel => VirtualDatabase?.PossuiQuilos ?? false;
        public bool LitrosVisivel => VirtualDatabase?.PossuiLitros ?? false;
        public bool PercentualLitrosVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiLitros ?? false);
        public bool MediaLitrosClienteVisivel => VirtualDatabase?.PossuiLitros ?? false;
        public bool MetrosVisivel => VirtualDatabase?.PossuiMetros ?? false;
        public bool PercentualMetrosVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiMetros ?? false);
        public bool MediaMetrosClienteVisivel => VirtualDatabase?.PossuiMetros ?? false;
        public bool Valor1Visivel => VirtualDatabase?.PossuiValor1 ?? false;
        public bool PercentualValor1Visivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor1 ?? false);
        public bool MediaValor1ClienteVisivel => VirtualDatabase?.PossuiValor1 ?? false;
        public bool Valor2Visivel => VirtualDatabase?.PossuiValor2 ?? false;
        public bool PercentualValor2Visivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor2 ?? false);
        public bool MediaValor2ClienteVisivel => VirtualDatabase?.PossuiValor2 ?? false;
        public bool Valor3Visivel => VirtualDatabase?.PossuiValor3 ?? false;
        public bool PercentualValor3Visivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor3 ?? false);
        public bool MediaValor3ClienteVisivel => VirtualDatabase?.PossuiValor3 ?? false;
        public bool Valor4Visivel => VirtualDatabase?.PossuiValor4 ?? false;
        public bool PercentualValor4Visivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor4 ?? false);
        public bool MediaValor4ClienteVisivel => VirtualDatabase?.PossuiValor4 ?? false;
        public bool Valor5Visivel => VirtualDatabase?.PossuiValor5 ?? false;
        public bool PercentualValor5Visivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor5 ?? false);
        public bool MediaValor5ClienteVisivel => VirtualDatabase?.PossuiValor5 ?? false;
        /// <summary>
        /// Font of each measure column, set by DestacaColunaPrincipal to either the Bold or the
        /// Regular resource.
        /// </summary>
        public FontFamily ValorFonte { get; set; }
        public FontFamily RentabilidadeFonte { get; set; }
        public FontFamily QuantidadeFonte { get; set; }
        public FontFamily QuilosFonte { get; set; }
        public FontFamily LitrosFonte { get; set; }
        public FontFamily MetrosFonte { get; set; }
        public FontFamily Valor1Fonte { get; set; }
        public FontFamily Valor2Fonte { get; set; }
        public FontFamily Valor3Fonte { get; set; }
        public FontFamily Valor4Fonte { get; set; }
        public FontFamily Valor5Fonte { get; set; }

        /// <summary>
        /// True before any load because the repository is still null, and afterwards only when at
        /// least one row was built, hidden rows included.
        /// </summary>
        public bool PossuiResultado => _repositorio == null || _repositorio.Any();

        public event EventHandler DadosAtualizados;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

        /// <summary>
        /// No setter here raises this event by hand; the PropertyChanged weaving library imported
        /// above adds the notifications to classes implementing INotifyPropertyChanged, and those
        /// notifications refresh the bindings.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;


        public bool PainelVisivel { get; set; }
        public bool PossuiPainel { get; }

        public RelatorioCurvaABCClienteStatus(Database virtualDatabase, bool exibirPercentuais, bool permiteExportar, eTipoSelecao classificarPor, int classeA, int classeB, int classeC)
        {
            // Set before InitializeComponent so the bindings declared in the XAML resolve against
            // this instance's properties.
            DataContext = this;
            InitializeComponent();

            VirtualDatabase = virtualDatabase;
            ExibirPercentuais = exibirPercentuais;
            ClassificarPor = classificarPor;
            ClasseA = classeA;
            ClasseB = classeB;
            ClasseC = classeC;
            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            // With copy mode None the grid's built-in clipboard copy produces nothing, so rows
            // cannot be copied out with Ctrl+C when exporting is not permitted.
            if (!permiteExportar) dataGridStatus.ClipboardCopyMode = DataGridClipboardCopyMode.None;
            
        }

        /// <summary>
        /// Async void handler: any error from the load is caught here and only logged and sent to
        /// telemetry, so a failed load does not crash the window. WPF can raise Loaded again when
        /// the control is re-added to the visual tree, which repeats the whole load.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                await AtualizaAsync();
                DataGridVisivel = true;
                Log.Information(Nome);
                TelemetriaStorage.RegistrarEvento("Relatório de Curva ABC de cliente por classificação");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar módulo {Nome}", Nome);
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
            }
        }

        /// <summary>
        /// Runs on the UI thread because _progresso was created there; e is the value reported by
        /// RelatorioCurvaABCClienteStatusList.Lista.
        /// </summary>
        private void _progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

        /// <summary>
        /// Requires _repositorio to be filled, which AtualizaAsync does first. The filter runs on a
        /// worker thread, and the await returns to the UI thread, so the totals and fonts are set
        /// there.
        /// </summary>
        private async Task CarregaRelatorioAsync()
        {
            RepositorioVisivel = await Task.Run(() => _repositorio.Where(r => r.Visivel).ToList());
            
            // Totals are computed from the visible rows only, so hidden rows add nothing to any
            // header.
            CarregaTotais(RepositorioVisivel, RepositorioVisivel.Count != _repositorio.Count);
            DestacaColunaPrincipal();
            
        }

        /// <summary>
        /// Only the column whose measure equals ClassificarPor gets the Bold font. If
        /// ClassificarPor matches none of these eleven measures, every column stays Regular.
        /// FindResource throws if Bold or Regular cannot be found in the resource lookup.
        /// </summary>
        private void DestacaColunaPrincipal()
        {
            ValorFonte = ClassificarPor == eTipoSelecao.Valor
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            RentabilidadeFonte = ClassificarPor == eTipoSelecao.Rentabilidade
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            QuantidadeFonte = ClassificarPor == eTipoSelecao.Quantidade
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            LitrosFonte = ClassificarPor == eTipoSelecao.Litros
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            QuilosFonte = ClassificarPor == eTipoSelecao.Quilos
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            MetrosFonte = ClassificarPor == eTipoSelecao.Metros
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            Valor1Fonte = ClassificarPor == eTipoSelecao.ValorAdicional1
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            Valor2Fonte = ClassificarPor == eTipoSelecao.ValorAdicional2
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            Valor3Fonte = ClassificarPor == eTipoSelecao.ValorAdicional3
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            Valor4Fonte = ClassificarPor == eTipoSelecao.ValorAdicional4
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");

            Valor5Fonte = ClassificarPor == eTipoSelecao.ValorAdicional5
                ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");
        }

        /// <summary>
        /// Builds every header cell from the visible rows. Percentage headers always read 100%
        /// because each total is the sum of exactly the rows shown. Every per-client average
        /// divides by the summed client count and returns 0 when that count is 0. Blocks for
        /// optional measures run only when the database has that measure.
        /// </summary>
        private void CarregaTotais(List<RelatorioCurvaABCClienteStatusList> repositorioVisivel, bool filtrado)
        {
            // Client count summed across the classification rows, used as the divisor for every
            // average below. With rows of 3, 5 and 2 clients it is 10.
            var clientes = repositorioVisivel.Sum(x => x.QuantidadeClientes);

            TipoHeader = new ColunaTotal("Classificação ABC", "-");

            // The client columns get a header only when the client type is active; otherwise
            // ClientesHeader and its percentage keep their prior value.
            if (VirtualDatabase.TipoEstaAtivo(eTipo.Cliente))
            {
                ClientesHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoPlural(eTipo.Cliente), 
                    clientes.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
                PercentualClientesHeader = new ColunaTotal("% Clientes", "-", eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            if (VirtualDatabase.PossuiValor)
            {
                var totalValor = repositorioVisivel.Sum(x => x.Valor);
                ValorHeader = new ColunaTotal("Valor total",
                    totalValor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                PercentualValorHeader = new ColunaTotal("% Valor", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                // Example: a total value of 1,000.00 over 4 clients gives 250.00 per client; with
                // no clients the average is 0 instead of a division by zero.
                var valorMedioCliente = clientes == 0 ? 0 : totalValor / clientes;
                ValorMedioClienteHeader = new ColunaTotal("Valor médio por cliente", $"{valorMedioCliente.FormatAsMoney()}", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiRentabilidade)
            {
                var totalRentabilidade = repositorioVisivel.Sum(x => x.Rentabilidade);
                RentabilidadeHeader = new ColunaTotal("Rentabilidade total",
                    totalRentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                PercentualRentabilidadeHeader = new ColunaTotal("% Rentabilidade", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var rentabilidadeMedia = clientes == 0 ? 0 : totalRentabilidade / clientes;
                RentabilidadeMediaClienteHeader = new ColunaTotal("Rentabilidade média por cliente", $"{rentabilidadeMedia.FormatAsMoney()}", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            // Quantity has no availability flag, so its header is rebuilt on every call.
            var quantidade = repositorioVisivel.Sum(x => x.Quantidade);
            QuantidadeHeader = new ColunaTotal("Quantidade total",
                quantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            PercentualQuantidadeHeader = new ColunaTotal("% Quantidade", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            // The double conversion keeps a fractional result: 7 units over 2 clients gives 3.5,
            // shown with one decimal place.
            var mediaQuantidadePorCliente = clientes == 0 ? 0 : (double)quantidade / Convert.ToDouble(clientes);
            QuantidadeMediaClienteHeader = new ColunaTotal("Quantidade média por cliente", $"{mediaQuantidadePorCliente.FormatAsNumericWithDecimalPlaces(1)}", eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

            if (VirtualDatabase.PossuiQuilos)
            {
                var totalQuilos = repositorioVisivel.Sum(x => x.Quilos);
                // The plural label comes from the database, so the header text follows how the
                // unit is named there; it is lowercased inside the average header.
                var quilosPlural = VirtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                QuilosHeader = new ColunaTotal(
                    quilosPlural,
                    totalQuilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico,
                    eCorDestaque.Valor);
                PercentualQuilosHeader = new ColunaTotal($"% {quilosPlural}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var mediaQuilosPorCliente = clientes == 0 ? 0 : totalQuilos / Convert.ToDouble(clientes);
                MediaQuilosClientesHeader = new ColunaTotal($"Média de {quilosPlural.ToLower()} por cliente", $"{mediaQuilosPorCliente.FormatAsNumericWithDecimalPlaces(1)}", eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiLitros)
            {
                var totalLitros = repositorioVisivel.Sum(x => x.Litros);
                var litrosPlural = VirtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                LitrosHeader = new ColunaTotal(
                    litrosPlural,
                    totalLitros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico,
                    eCorDestaque.Valor);
                PercentualLitrosHeader = new ColunaTotal($"% {litrosPlural}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var mediaLitrosPorCliente = clientes == 0 ? 0 : totalLitros / Convert.ToDouble(clientes);
                MediaLitrosClienteHeader = new ColunaTotal($"Média de {litrosPlural.ToLower()} por cliente", $"{mediaLitrosPorCliente.FormatAsNumericWithDecimalPlaces(1)}", eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiMetros)
            {
                var totalMetros = repositorioVisivel.Sum(x => x.Metros);
                var metrosPlural = VirtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                MetrosHeader = new ColunaTotal(
                    metrosPlural,
                    totalMetros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico,
                    eCorDestaque.Valor);
                PercentualMetrosHeader = new ColunaTotal($"% {metrosPlural}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var mediaMetrosPorCliente = clientes == 0 ? 0 : totalMetros / Convert.ToDouble(clientes);
                MediaMetrosClienteHeader = new ColunaTotal($"Média de {metrosPlural.ToLower()} por cliente", $"{mediaMetrosPorCliente.FormatAsNumericWithDecimalPlaces(1)}", eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            }

            // The five additional values follow the same pattern as Valor: money formatting, a
            // label taken from the database, and a per-client average that is 0 when there are no
            // clients.
            if (VirtualDatabase.PossuiValor1)
            {
                var totalValor1 = repositorioVisivel.Sum(x => x.Valor1);
                var valorAdicionalPlural = VirtualDatabase.DescricaoTipoPlural(eTipo.ValorAdicional1);
                Valor1Header = new ColunaTotal(
                    valorAdicionalPlural,
                    totalValor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro,
                    eCorDestaque.Valor);
                PercentualValor1Header = new ColunaTotal($"% {valorAdicionalPlural}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var mediaValorPorCliente = clientes == 0 ? 0 : totalValor1 / clientes;
                MediaValor1ClienteHeader = new ColunaTotal($"Média de {valorAdicionalPlural.ToLower()} por cliente", $"{mediaValorPorCliente.FormatAsMoney()}", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor2)
            {
                var totalValor2 = repositorioVisivel.Sum(x => x.Valor2);
                var valorAdicionalPlural = VirtualDatabase.DescricaoTipoPlural(eTipo.ValorAdicional2);
                Valor2Header = new ColunaTotal(
                    valorAdicionalPlural,
                    totalValor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro,
                    eCorDestaque.Valor);
                PercentualValor2Header = new ColunaTotal($"% {valorAdicionalPlural}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var mediaValorPorCliente = clientes == 0 ? 0 : totalValor2 / clientes;
                MediaValor2ClienteHeader = new ColunaTotal($"Média de {valorAdicionalPlural.ToLower()} por cliente", $"{mediaValorPorCliente.FormatAsMoney()}", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor3)
            {
                var totalValor3 = repositorioVisivel.Sum(x => x.Valor3);
                var valorAdicionalPlural = VirtualDatabase.DescricaoTipoPlural(eTipo.ValorAdicional3);
                Valor3Header = new ColunaTotal(
                    valorAdicionalPlural,
                    totalValor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro,
                    eCorDestaque.Valor);
                PercentualValor3Header = new ColunaTotal($"% {valorAdicionalPlural}", "100%",
                    eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var mediaValorPorCliente = clientes == 0 ? 0 : totalValor3 / clientes;
                MediaValor3ClienteHeader = new ColunaTotal($"Média de {valorAdicionalPlural.ToLower()} por cliente", $"{mediaValorPorCliente.FormatAsMoney()}", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor4)
            {
                var totalValor4 = repositorioVisivel.Sum(x => x.Valor4);
                var valorAdicionalPlural = VirtualDatabase.DescricaoTipoPlural(eTipo.ValorAdicional4);
                Valor4Header = new ColunaTotal(
                    valorAdicionalPlural,
                    totalValor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro,
                    eCorDestaque.Valor);
                PercentualValor4Header = new ColunaTotal($"% {valorAdicionalPlural}", "100%",
                    eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var mediaValorPorCliente = clientes == 0 ? 0 : totalValor4 / clientes;
                MediaValor4ClienteHeader = new ColunaTotal($"Média de {valorAdicionalPlural.ToLower()} por cliente", $"{mediaValorPorCliente.FormatAsMoney()}", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor5)
            {
                var totalValor5 = repositorioVisivel.Sum(x => x.Valor5);
                var valorAdicionalPlural = VirtualDatabase.DescricaoTipoPlural(eTipo.ValorAdicional5);
                Valor5Header = new ColunaTotal(
                    valorAdicionalPlural,
                    totalValor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro,
                    eCorDestaque.Valor);
                PercentualValor5Header = new ColunaTotal($"% {valorAdicionalPlural}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                var mediaValorPorCliente = clientes == 0 ? 0 : totalValor5 / clientes;
                MediaValor5ClienteHeader = new ColunaTotal($"Média de {valorAdicionalPlural.ToLower()} por cliente", $"{mediaValorPorCliente.FormatAsMoney()}", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }
        }

        /// <summary>
        /// Search is not supported by this report: the body is empty and PermiteBusca returns
        /// false.
        /// </summary>
        public void Busca(string termo)
        {
        }

        /// <summary>
        /// Returns the grid's current content as CSV text through an extension method on the
        /// DataGrid.
        /// </summary>
        public string GetCSVContent()
        {
            return dataGridStatus.GetCSVFromObject();
        }

        /// <summary>
        /// The steps must run in this order: classify, build all rows into _repositorio, filter and
        /// total them, then raise DadosAtualizados so listeners see finished data. Exceptions from
        /// any step propagate to the caller, which on load is UserControl_Loaded.
        /// </summary>
        public async Task AtualizaAsync()
        {
            var classificacoes = await CurvaABCService.GetClienteClassificacao(VirtualDatabase, ClasseA, ClasseB, ClasseC, ClassificarPor);
            // Progress is reset before the rows are built so the bar starts at zero on each
            // refresh.
            Progresso = 0;
            Carregando = true;
            // Row building runs on a worker thread and reports through _progresso; the lambda
            // assigns _repositorio, which CarregaRelatorioAsync reads after the await.
            await Task.Run(() => _repositorio = RelatorioCurvaABCClienteStatusList.Lista(VirtualDatabase, classificacoes.ToList(), _progresso).ToList());
            await CarregaRelatorioAsync();
            Carregando = false;

            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Async void handler that turns the selected classification rows into client filters. It
        /// asks CurvaABCService again for the classification with the same limits and measure,
        /// keeps clients whose class is among those selected, and joins them to
        /// VirtualDatabase.Clientes by ID to get each name. The inner join drops any classified
        /// client ID with no matching client, and an empty selection yields an empty filter list.
        /// </summary>
        private async void DataGridStatus_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var classesSelecionadas = dataGridStatus
                .SelectedItems
                .Cast<RelatorioCurvaABCClienteStatusList>()
                .Select(t => t.Classificacao)
                .ToArray();

            var preferencias = Services.Preferencias.GetPreferencias();
            var filtros = (await CurvaABCService.GetClienteClassificacao(VirtualDatabase, ClasseA, ClasseB, ClasseC, ClassificarPor))
                .Where(c => classesSelecionadas.Contains(c.Classificacao))
                .ToList()
                .Join(VirtualDatabase.Clientes, classificacao => classificacao.ClienteID, cliente => cliente.ID, (classificacao, cliente)
                    => new Filtro(eTipo.Cliente, classificacao.ClienteID, cliente.Nome));

            // The join is lazy; ToList here runs it once, on the UI thread the handler resumed on
            // after the await.
            FiltrosSelecionadosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros.ToList()));
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGridStatus.Copiar();
        }

        public async Task SaveExcelFile(string caminho)
        {
            // The DataTable receives only RepositorioVisivel, the rows that passed the Visivel
            // filter; the save is awaited so callers know when the file is complete.
            var dataTable = dataGridStatus.ToDataTable(RepositorioVisivel);
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }
    }
}
