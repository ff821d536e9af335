 /*
  * Shows a WPF sales report grouped by one dimension (TipoFiltro), with one row per item of that
  * dimension and a total in the header of each column. On load, AtualizaAsync builds the full row
  * list on a worker thread while reporting progress, keeps it in _repositorio, copies it into
  * RepositorioVisivel for display and computes the column totals. The loaded handler then switches
  * off columns for measures the database lacks. Busca narrows RepositorioVisivel, recomputes the
  * totals and selects or clears the grid rows, and each selection change is published as filters
  * through FiltrosSelecionadosAlterados. The visible rows can be exported as CSV, copied to the
  * clipboard or saved as an Excel file.
  */
 using ClosedXML.Excel;
using LiveChartsCore.Geo;
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using eTipo = Cyreren.Services.Model.eTipo;
using VirtualDatabaseExtensions = ValraRen.Helpers.VirtualDatabaseExtensions;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    [AddINotifyPropertyChangedInterface]
    public partial class RelatorioVendasDetalhe : UserControl, IRelatorioVendas
    {
        #region Eventos Registráveis
        /// <summary>
        /// Raised from the grid's selection handler with one Filtro per selected row, carrying
        /// TipoFiltro, the row's RepresentanteID and its Nome.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;
        /// <summary>
        /// Raised at the end of every AtualizaAsync, after the rows and totals have been replaced.
        /// </summary>
        public event EventHandler? DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        #endregion

        #region Atributos
        /// <summary>
        /// Source of the rows, the type descriptions, the Possui* flags that decide which totals
        /// and columns exist, and the database-wide figures used by the KPI totals.
        /// </summary>
        private readonly Database _virtualDatabase;
        /// <summary>
        /// Full unfiltered result of the last load. It is null until the first AtualizaAsync
        /// finishes and is never changed by Busca, which only replaces the visible copy.
        /// </summary>
        private List<RelatorioVendasDetalheList>? _repositorio;
        /// <summary>
        /// Created in the constructor, so Progress&lt;T&gt; captures the synchronization context
        /// current there, which for a WPF control is its UI thread; reports made on the worker
        /// thread in AtualizaAsync are posted back to it.
        /// </summary>
        private readonly Progress<double> _progresso;
        #endregion

        #region Propriedades
        #region Interface
        /// <summary>
        /// The class attribute has PropertyChanged.Fody raise change notifications from these
        /// setters, so assigning a header, a flag or a list is enough to refresh the bound view.
        /// TipoFiltro is the dimension the rows are grouped by and is fixed at construction.
        /// </summary>
        public eTipo TipoFiltro { get; private set; }
        public bool PermiteBusca => true;
        /// <summary>
        /// Looks up the Tipo whose TipoColuna matches TipoFiltro for the title; with no match it
        /// falls back to the plain title without the "por ..." suffix.
        /// </summary>
        public string Nome => _virtualDatabase is not null && _virtualDatabase.Tipos.FirstOrDefault(t => t.TipoColuna == TipoFiltro) is Tipo tipo ? "Relatório de vendas por " + tipo.DescricaoSingular : "Relatório de vendas";
        /// <summary>
        /// Fed by _progresso and reset to 0 at the start of each load.
        /// </summary>
        public double Progresso { get; set; }
        public bool Carregando { get; private set; }
        /// <summary>
        /// Rows currently shown. It is a separate list from _repositorio, so a search replaces it
        /// without touching the full set.
        /// </summary>
        public List<RelatorioVendasDetalheList>? RepositorioVisivel { get; private set; }
        public bool DataGridVisivel { get; set; }
        /// <summary>
        /// None blocks copying from the grid when the constructor is told exporting is not allowed;
        /// otherwise copies include the column headers.
        /// </summary>
        public DataGridClipboardCopyMode TipoCopiaDatagrid { get; set; }
        #endregion
        #region Cabeçalhos de colunas
        /// <summary>
        /// Each ColunaTotal pairs a column title with its formatted total. CarregaTotais rebuilds
        /// them after every load and search; headers for measures the database lacks are never
        /// assigned there.
        /// </summary>
        public ColunaTotal? RepresentanteHeader { get; set; }
        public ColunaTotal? ValorHeader { get; set; }
        public ColunaTotal? ValorPercentualHeader { get; set; }
        public ColunaTotal? RentabilidadeHeader { get; set; }
        public ColunaTotal? RentabilidadePercentualHeader { get; set; }
        public ColunaTotal? QuantidadeHeader { get; set; }
        public ColunaTotal? QuantidadePercentualHeader { get; set; }
        public ColunaTotal? QuilosHeader { get; set; }
        public ColunaTotal? QuilosPercentualHeader { get; set; }
        public ColunaTotal? LitrosHeader { get; set; }
        public ColunaTotal? LitrosPercentualHeader { get; set; }
        public ColunaTotal? MetrosHeader { get; set; }
        public ColunaTotal? MetrosPercentualHeader { get; set; }
        public ColunaTotal? Valor1Header { get; set; }
        public ColunaTotal? Valor1PercentualHeader { get; set; }
        public ColunaTotal? Valor2Header { get; set; }
        public ColunaTotal? Valor2PercentualHeader { get; set; }
        public ColunaTotal? Valor3Header { get; set; }
        public ColunaTotal? Valor3PercentualHeader { get; set; }
        public ColunaTotal? Valor4Header { get; set; }
        public ColunaTotal? Valor4PercentualHeader { get; set; }
        public ColunaTotal? Valor5Header { get; set; }
        public ColunaTotal? Valor5PercentualHeader { get; set; }
        public ColunaTotal? PedidosHeader { get; set; }
        public ColunaTotal? ProdutosHeader { get; set; }
        public ColunaTotal? ClientesHeader { get; set; }
        public ColunaTotal? MargemHeader { get; set; }
        public ColunaTotal? TicketMedioHeader { get; set; }
        public ColunaTotal? DiasEntrePedidosHeader { get; set; }
        public ColunaTotal? ValorMedioPorDiaHeader { get; set; }
        public ColunaTotal? DiasUltimaVendaHeader { get; set; }
        public ColunaTotal? ValorUltimaVendaHeader { get; set; }
        public ColunaTotal? PrecoMedioProdutoHeader { get; set; }
        #endregion
        #region Visibilidades de colunas
        /// <summary>
        /// All base flags start true, so every column exists until VisibilidadeColunas runs after
        /// the first load and switches off the measures the database does not have.
        /// </summary>
        public bool RepresentanteVisivel { get; set; } = true;
        public bool ValorVisivel { get; set; } = true;
        /// <summary>
        /// Percentage columns are derived: one is shown only when its base column is visible and
        /// ExibeColunasPercentual is on, which is false by default. Fody also notifies these
        /// getters when the properties they read change.
        /// </summary>
        public bool ValorPercentualVisivel => ValorVisivel && ExibeColunasPercentual;
        public bool RentabilidadeVisivel { get; set; } = true;
        public bool RentabilidadePercentualVisivel => RentabilidadeVisivel && ExibeColunasPercentual;
        public bool QuantidadeVisivel { get; set; } = true;
        public bool QuantidadePercentualVisivel => QuantidadeVisivel && ExibeColunasPercentual;
        public bool QuilosVisivel { get; set; } = true;
        public bool QuilosPercentualVisivel => QuilosVisivel && ExibeColunasPercentual;
        public bool LitrosVisivel { get; set; } = true;
        public bool LitrosPercentualVisivel => LitrosVisivel && ExibeColunasPercentual;
        public bool MetrosVisivel { get; set; } = true;
        public bool MetrosPercentualVisivel => MetrosVisivel && ExibeColunasPercentual;
        public bool Valor1Visivel { get; set; } = true;
        public bool Valor1PercentualVisivel => Valor1Visivel && ExibeColunasPercentual;
        public bool Valor2Visivel { get; set; } = true;
        public bool Valor2PercentualVisivel => Valor2Visivel && ExibeColunasPercentual;
        public bool Valor3Visivel { get; set; } = true;
        public bool Valor3PercentualVisivel => Valor3Visivel && ExibeColunasPercentual;
        public bool Valor4Visivel { get; set; } = true;
        public bool Valor4PercentualVisivel => Valor4Visivel && ExibeColunasPercentual;
        public bool Valor5Visivel { get; set; } = true;
        public bool Valor5PercentualVisivel => Valor5Visivel && ExibeColunasPercentual;
        public bool PedidosVisivel { get; set; } = true;
        public bool ProdutosVisivel { get; set; } = true;
        public bool ClientesVisivel { get; set; } = true;
        /// <summary>
        /// Margin needs both value and profitability because it is their ratio; the value-based KPI
        /// columns below simply follow ValorVisivel.
        /// </summary>
        public bool MargemVisivel => ValorVisivel && RentabilidadeVisivel;
        public bool TicketMedioVisivel => ValorVisivel;
        public bool DiasEntrePedidosVisivel { get; set; } = true;
        public bool ValorMedioPorDiaVisivel => ValorVisivel;
        public bool DiasUltimaVendaVisivel { get; set; } = true;
        public bool ValorUltimaVendaVisivel => ValorVisivel;
        public bool PrecoMedioProdutoVisivel => ValorVisivel;
        public bool ExibeColunasPercentual { get; set; } = false;
        #endregion
        /// <summary>
        /// Checks the full list, not the visible one. It is true before the first load, while
        /// _repositorio is still null, and afterwards whenever the load produced at least one row;
        /// a search matching nothing does not make it false.
        /// </summary>
        public bool PossuiResultado => _repositorio is null || _repositorio.Any();
        public bool PainelVisivel { get; set; }
        public bool PossuiPainel => false;
        #endregion

        #region Construtor
        public RelatorioVendasDetalhe(Database database, bool permiteExportar, eTipo tipo)
        {
            InitializeComponent();
            TipoFiltro = tipo;
            _virtualDatabase = database;
            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
        }
        #endregion

        #region Métodos
        #region Garaias
        /// <summary>
        /// Runs on the context captured by _progresso, so the bound Progresso property is not set
        /// from the worker thread.
        /// </summary>
        private void _progresso_ProgressChanged(object? sender, double e)
        {
            Progresso = e;
        }
        #endregion

        #region Interface
        public async Task AtualizaAsync()
        {
            // Reset before the worker starts, so a reload does not begin at the previous run's
            // final value.
            Progresso = 0;
            Carregando = true;

            // The list is built and assigned inside Task.Run, so the grouping over the database
            // runs off the UI thread; progress flows back through _progresso.
            await Task.Run(() => _repositorio = RelatorioVendasDetalheList.Lista(_virtualDatabase, TipoFiltro, _progresso).ToList());
            // ToList makes a new list for display, so later searches replace RepositorioVisivel
            // while _repositorio keeps every row; both lists share the same row objects.
            RepositorioVisivel = _repositorio.ToList();
            // Must come after the visible list is assigned, because CarregaTotais reads
            // RepositorioVisivel and compares its size with _repositorio.
            CarregaTotais();

            Carregando = false;
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Rebuilds every header total. Measure sums come from the visible rows. Percentage totals
        /// are 1 (100%) when nothing is filtered and otherwise the sum of the visible rows' shares.
        /// KPIs that depend on the whole database show "-" when the view is filtered.
        /// </summary>
        private void CarregaTotais()
        {
            var repositorioVisivel = RepositorioVisivel;
            // Filtering is detected by row count alone, so a search matching every row counts as
            // unfiltered and the database-wide KPIs stay visible. For example, 40 of 40 rows is
            // unfiltered, while 12 of 40 is filtered.
            var exibeFiltrado = RepositorioVisivel.Count != _repositorio.Count;
            var representante = repositorioVisivel.Count;
            var valorTotal = repositorioVisivel.Sum(v => v.ValorTotal);
            var totalRentabilidade = repositorioVisivel.Sum(v => v.RentabilidadeTotal);
            var totalValor1 = repositorioVisivel.Sum(v => v.Valor1);
            var totalValor2 = repositorioVisivel.Sum(v => v.Valor2);
            var totalValor3 = repositorioVisivel.Sum(v => v.Valor3);
            var totalValor4 = repositorioVisivel.Sum(v => v.Valor4);
            var totalValor5 = repositorioVisivel.Sum(v => v.Valor5);

            // Exactly one row takes the singular description; zero or several rows take the
            // plural.
            var repDesc = representante == 1 ? _virtualDatabase.DescricaoTipoSingular(TipoFiltro) : _virtualDatabase.DescricaoTipoPlural(TipoFiltro);

            // The title is always the singular description; the total text is the row count
            // followed by the lower-cased description.
            RepresentanteHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(TipoFiltro), $"{representante.FormatAsNumeric()} {repDesc.ToLower()}");

            if (_virtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor", valorTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                // When filtered down to two rows with value shares 0.5 and 0.3, the header shows
                // 80%; unfiltered, it is fixed at 1.
                var percentualTotalValor = exibeFiltrado ? repositorioVisivel.Sum(r => r.ValorPercentual) : 1;
                ValorPercentualHeader = new ColunaTotal("% Valor", percentualTotalValor.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

                // When filtered, the ticket is computed from the visible value and order sums, yet
                // the header shows "-" in percentual style. Unfiltered, it comes from the whole
                // database and is shown as money.
                var valorTicketMedio = exibeFiltrado ? CalculadoraKPI.TicketMedio(valorTotal, repositorioVisivel.Sum(x => x.Pedidos)) : CalculadoraKPI.TicketMedio(_virtualDatabase);
                TicketMedioHeader = new ColunaTotal("Ticket médio", exibeFiltrado ? "-" : valorTicketMedio.FormatAsMoney(), exibeFiltrado ? eEstiloTotalColuna.Percentual : eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

                // Filtered, the average price uses the visible quantity and value sums;
                // unfiltered, CalculadoraKPI computes it from the database. Both cases are
                // displayed.
                var precoMedioProduto = exibeFiltrado ? CalculadoraKPI.PrecoMedio(repositorioVisivel.Sum(x => x.Quantidade), repositorioVisivel.Sum(x => x.ValorTotal)) : CalculadoraKPI.PrecoMedio(_virtualDatabase);
                PrecoMedioProdutoHeader = new ColunaTotal("Preço médio de produto", precoMedioProduto.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI); ;

                // Available only for the whole database; when filtered, the value stays 0 and the
                // header shows "-".
                var valorMedioPorDiaDeSemana = exibeFiltrado ? 0 : CalculadoraKPI.ValorMedioPorDiaDaSemana(_virtualDatabase, valorTotal);
                ValorMedioPorDiaHeader = new ColunaTotal("Valor médio por dia de semana", exibeFiltrado ? "-" : valorMedioPorDiaDeSemana.FormatAsMoney(), exibeFiltrado ? eEstiloTotalColuna.Percentual : eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

                // Last-sale figures have no column total, so both last-sale headers always show
                // "-".
                ValorUltimaVendaHeader = new ColunaTotal("Valor da última venda", "-", eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            if (_virtualDatabase.PossuiRentabilidade)
            {
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", totalRentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                // Follows the same rule as the value share: 1 when unfiltered, the sum of the
                // visible rows' shares otherwise.
                var percentualTotalRentabilidade = exibeFiltrado ? repositorioVisivel.Sum(r => r.RentabilidadePercentual) : 1;
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", percentualTotalRentabilidade.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade)
            {
                // Profitability over value for the visible rows. A zero value gives 0 instead of a
                // division by zero; value 1000 with profitability 250 gives 0.25, shown as 25%.
                var margem = valorTotal == 0 ? 0 : totalRentabilidade / valorTotal;
                MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            // Quantity and its share have no Possui* guard, so they are computed for every
            // database.
            var quantidade = repositorioVisivel.Sum(v => v.Quantidade);
            QuantidadeHeader = new ColunaTotal("Quantidade", quantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

            var percentualQuantidade = exibeFiltrado ? repositorioVisivel.Sum(r => r.QuantidadePercentual) : 1;
            QuantidadePercentualHeader = new ColunaTotal("% Quantidade", percentualQuantidade.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            if (_virtualDatabase.PossuiLitros)
            {
                // Each unit-measure block takes its title from the plural description of its own
                // eTipo, prefixes "% " for the share column and formats the total with two
                // decimals.
                var titulo = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                var totalLitros = repositorioVisivel.Sum(v => v.Litros);
                LitrosHeader = new ColunaTotal(titulo, totalLitros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                var percentualLitros = exibeFiltrado ? repositorioVisivel.Sum(r => r.LitrosPercentual) : 1;
                LitrosPercentualHeader = new ColunaTotal("% " + titulo, percentualLitros.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiQuilos)
            {
                var titulo = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                var totalQuilos = repositorioVisivel.Sum(v => v.Quilos);
                QuilosHeader = new ColunaTotal(titulo, totalQuilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                var percentualQuilos = exibeFiltrado ? repositorioVisivel.Sum(r => r.QuilosPercentual) : 1;
                QuilosPercentualHeader = new ColunaTotal("% " + titulo, percentualQuilos.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiMetros)
            {
                var titulo = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                var totalMetros = repositorioVisivel.Sum(v => v.Metros);
                MetrosHeader = new ColunaTotal(titulo, totalMetros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                var percentualMetros = exibeFiltrado ? repositorioVisivel.Sum(r => r.MetrosPercentual) : 1;
                MetrosPercentualHeader = new ColunaTotal("% " + titulo, percentualMetros.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor1)
            {
                // Valor1 to Valor5 follow the same pattern as the unit measures, but their totals
                // are formatted as money.
                var titulo = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                Valor1Header = new ColunaTotal(titulo, totalValor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                var percentual = exibeFiltrado ? repositorioVisivel.Sum(x => x.Valor1Percentual) : 1;
                Valor1PercentualHeader = new ColunaTotal("% " + titulo, percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor2)
            {
                var titulo = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                Valor2Header = new ColunaTotal(titulo, totalValor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                var percentual = exibeFiltrado ? repositorioVisivel.Sum(x => x.Valor2Percentual) : 1;
                Valor2PercentualHeader = new ColunaTotal("% " + titulo, percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor3)
            {
                var titulo = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                Valor3Header = new ColunaTotal(titulo, totalValor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                var percentual = exibeFiltrado ? repositorioVisivel.Sum(x => x.Valor3Percentual) : 1;
                Valor3PercentualHeader = new ColunaTotal("% " + titulo, percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor4)
            {
                var titulo = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                Valor4Header = new ColunaTotal(titulo, totalValor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                var percentual = exibeFiltrado ? repositorioVisivel.Sum(x => x.Valor4Percentual) : 1;
                Valor4PercentualHeader = new ColunaTotal("% " + titulo, percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor5)
            {
                var titulo = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                Valor5Header = new ColunaTotal(titulo, totalValor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                var percentual = exibeFiltrado ? repositorioVisivel.Sum(x => x.Valor5Percentual) : 1;
                Valor5PercentualHeader = new ColunaTotal("% " + titulo, percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Order, product and customer counts are taken from the whole database, not from the
            // rows. They are therefore shown only unfiltered and read "-" otherwise.
            var pedidos = exibeFiltrado ? 0 : _virtualDatabase.Vendas.Count();
            PedidosHeader = new ColunaTotal("Pedidos", exibeFiltrado ? "-" : pedidos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            var produtos = exibeFiltrado ? 0 : _virtualDatabase.Produtos.Count();
            ProdutosHeader = new ColunaTotal("Produtos", exibeFiltrado ? "-" : produtos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            var clientes = exibeFiltrado ? 0 : _virtualDatabase.Clientes.Count();
            ClientesHeader = new ColunaTotal("Clientes", exibeFiltrado ? "-" : clientes.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            // Database-wide purchase interval, formatted with two decimals; "-" when filtered.
            var frequenciaCompraEmDias = exibeFiltrado ? 0 : CalculadoraKPI.FrequenciaCompraEmDias(_virtualDatabase);
            DiasEntrePedidosHeader = new ColunaTotal("Uma venda ocorre a cada quantos dias", exibeFiltrado ? "-" : frequenciaCompraEmDias.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            DiasUltimaVendaHeader = new ColunaTotal("Dias desde a última venda", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
        }
        #endregion

        #region Controladores de eventos
        /// <summary>
        /// Sets only the base flags from the database; the percentage, margin and value-based KPI
        /// flags follow through their getters. Quantity, orders, products, customers and the
        /// day-count columns stay on.
        /// </summary>
        private void VisibilidadeColunas()
        {
            ValorVisivel = _virtualDatabase.PossuiValor;
            RentabilidadeVisivel = _virtualDatabase.PossuiRentabilidade;
            QuilosVisivel = _virtualDatabase.PossuiQuilos;
            LitrosVisivel = _virtualDatabase.PossuiLitros;
            MetrosVisivel = _virtualDatabase.PossuiMetros;
            Valor1Visivel = _virtualDatabase.PossuiValor1;
            Valor2Visivel = _virtualDatabase.PossuiValor2;
            Valor3Visivel = _virtualDatabase.PossuiValor3;
            Valor4Visivel = _virtualDatabase.PossuiValor4;
            Valor5Visivel = _virtualDatabase.PossuiValor5;
        }
        /// <summary>
        /// Rows and totals are loaded first and the column flags are set next, so the grid is
        /// revealed only after both are in place. The report title is then logged.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            await AtualizaAsync();
            VisibilidadeColunas();
            DataGridVisivel = true;
            Serilog.Log.Information(Nome);
        }

        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Each selected row becomes a Filtro of this report's type, identified by
            // RepresentanteID and labelled with Nome; an empty selection publishes an empty list.
            var filtros = dataGrid.SelectedItems.Cast<RelatorioVendasDetalheList>()
                .Select(item => new Filtro(TipoFiltro, item.RepresentanteID, item.Nome));
            FiltrosSelecionadosAlterados!(this, new FiltrosSelecionadosRelatorioEventArgs(filtros.ToList()));
        }
        #endregion

        #region Interface
        /// <summary>
        /// Always filters from the full _repositorio, so successive searches do not compound, and
        /// recomputes the totals for the new visible rows.
        /// </summary>
        public void Busca(string termo)
        {
            RepositorioVisivel = _repositorio.Busca(termo).ToList();
            CarregaTotais();
            // A non-blank term selects every grid row, which through SelectionChanged publishes
            // them as filters; a blank term unselects all rows, publishing an empty filter list.
            if (!string.IsNullOrWhiteSpace(termo))
                dataGrid.SelectAll();
            else
                dataGrid.UnselectAll();
        }

        public string GetCSVContent()
        {
            return dataGrid.GetCSVFromObject();
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGrid.Copiar();
        }

        /// <summary>
        /// Exports RepositorioVisivel, so the file holds the rows left by the last search, with
        /// columns taken from the grid.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
        {
            if (dataGrid is null)
            {
                throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));
            }
            using DataTable dataTable = dataGrid.ToDataTable(RepositorioVisivel);
            // The using declaration keeps the table alive until the awaited save completes, then
            // disposes it when the method returns.
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }
        #endregion
        #endregion
    }
}
