/*
 * Shows sales totals grouped by city in a grid and puts a totals row in the column headers. On
 * load, AtualizaAsync builds the full row list on a worker thread while reporting progress, copies
 * it into the visible list and computes the header totals. Column visibility is then set from the
 * measures the database carries, and the grid is shown. Busca narrows the visible list, recomputes
 * totals and selects or clears rows; grid selection is passed to listeners as city filters. Two
 * lists are shared: _repositorio holds every row and RepositorioVisivel holds the rows shown, and
 * CarregaTotais compares their counts to tell whether a filter is active.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using eTipo = Cyreren.Services.Model.eTipo;
using Filtro = Cyreren.Services.Model.Filtro;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    public partial class RelatorioVendasCidade : UserControl, IRelatorioVendas, INotifyPropertyChanged
    {
        /// <summary>
        /// Set once in the constructor. It supplies the rows, the flags saying which measures
        /// exist, the type descriptions and every database-wide KPI used in the totals.
        /// </summary>
        private readonly Database _virtualDatabase;
        /// <summary>
        /// Full, unfiltered result of the last load. It is null until the first AtualizaAsync
        /// finishes, and PossuiResultado reports true while it is null.
        /// </summary>
        private List<RelatorioVendasCidadeList> _repositorio;
        /// <summary>
        /// Progress&lt;T&gt; captures the current synchronization context when it is constructed.
        /// Because it is created in the constructor, reports made from the worker thread in
        /// AtualizaAsync are delivered on that context.
        /// </summary>
        private readonly Progress<double> _progresso;
        /// <summary>
        /// Raised from grid selection changes, carrying one Filtro per selected city row.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        /// <summary>
        /// Raised once at the end of each AtualizaAsync, after the visible list and the header
        /// totals are in place.
        /// </summary>
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        /// <summary>
        /// Fixed to the city type. It picks the description in the first header and the type of
        /// each Filtro built from selected rows.
        /// </summary>
        public eTipo TipoFiltro { get; private set; } = eTipo.Cidade;
        public bool PermiteBusca => true;
        public string Nome => "Relatório de vendas por cidade";
        public double Progresso { get; set; }
        public bool Carregando { get; private set; }
        /// <summary>
        /// Kept as a separate list from _repositorio, so Busca can replace it without losing the
        /// full set that later searches start from.
        /// </summary>
        public List<RelatorioVendasCidadeList> RepositorioVisivel { get; private set; }
        public bool DataGridVisivel { get; set; }
        public DataGridClipboardCopyMode TipoCopiaDatagrid { get; set; }

        /// <summary>
        /// Header totals, all built by CarregaTotais. Those for optional measures (value,
        /// profitability, litres, kilos, metres, Valor1 to Valor5, margin and the value-based KPIs)
        /// are assigned only when the database has that measure; otherwise they are left
        /// unassigned.
        /// </summary>
        public ColunaTotal CidadeHeader { get; set; }
        public ColunaTotal EstadoHeader { get; set; }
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
        public ColunaTotal ProdutosHeader { get; set; }
        public ColunaTotal ClientesHeader { get; set; }
        public ColunaTotal MargemHeader { get; set; }
        public ColunaTotal TicketMedioHeader { get; set; }
        public ColunaTotal DiasEntrePedidosHeader { get; set; }
        public ColunaTotal ValorMedioPorDiaHeader { get; set; }
        public ColunaTotal DiasUltimaVendaHeader { get; set; }
        public ColunaTotal ValorUltimaVendaHeader { get; set; }
        public ColunaTotal PrecoMedioProdutoHeader { get; set; }

        /// <summary>
        /// These start as true. After the first load, VisibilidadeColunas overwrites only the flags
        /// tied to database measures; the remaining settable flags keep whatever value they hold.
        /// </summary>
        public bool RepresentanteVisivel { get; set; } = true;
        public bool ValorVisivel { get; set; } = true;
        /// <summary>
        /// Each percentage column needs its base column visible and ExibeColunasPercentual switched
        /// on. If either is false, the percentage column is hidden.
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
        /// Margin is rentabilidade divided by valor, so it needs both columns. The ticket,
        /// daily-average, last-sale-value and average-price columns derive from value and follow
        /// ValorVisivel.
        /// </summary>
        public bool MargemVisivel => ValorVisivel && RentabilidadeVisivel;
        public bool TicketMedioVisivel => ValorVisivel;
        public bool DiasEntrePedidosVisivel { get; set; } = true;
        public bool ValorMedioPorDiaVisivel => ValorVisivel;
        public bool DiasUltimaVendaVisivel { get; set; } = true;
        public bool ValorUltimaVendaVisivel => ValorVisivel;
        public bool PrecoMedioProdutoVisivel => ValorVisivel;
        public bool ExibeColunasPercentual { get; set; }

        /// <summary>
        /// True before any load (null list) and true when the load returned at least one row. It is
        /// false only for a completed load with no rows.
        /// </summary>
        public bool PossuiResultado => _repositorio is null || _repositorio.Any();
        public bool PainelVisivel { get; set; }
        public bool PossuiPainel => false;

        public RelatorioVendasCidade(Database database, bool permiteExportar)
        {
            InitializeComponent();
            _virtualDatabase = database;
            _progresso = new Progress<double>();
            // Subscribed before any load, so the first report from AtualizaAsync is already
            // captured.
            _progresso.ProgressChanged += _progresso_ProgressChanged;
            // The export permission is applied once here and decides the grid's clipboard copy
            // mode.
            Permissoes(permiteExportar);
        }
        private void _progresso_ProgressChanged(object sender, double e)
        {
            // Stores the latest reported value. Reports arrive through the context captured by
            // _progresso.
            Progresso = e;
        }
        public async Task AtualizaAsync()
        {
            // Progress is reset and Carregando is raised before the work starts, so a reload does
            // not begin from the previous run's final value.
            Progresso = 0;
            Carregando = true;

            // ToList runs inside the lambda, so enumerating Lista, and any progress it reports,
            // happens on the thread pool instead of the calling thread.
            await Task.Run(() => _repositorio = RelatorioVendasCidadeList.Lista(_virtualDatabase, _progresso).ToList());
            // The visible list starts as a copy of the full list. The counts are then equal, and
            // CarregaTotais treats the data as unfiltered.
            RepositorioVisivel = _repositorio.ToList();
            // Must follow the two assignments above, because CarregaTotais reads both lists and
            // compares their counts.
            CarregaTotais();
            Carregando = false;
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }
        /// <summary>
        /// Rebuilds every header total from RepositorioVisivel. Measures are summed over the
        /// visible rows. KPIs that come only from database-wide figures show "-" when a filter is
        /// active, because they would not reflect the visible rows.
        /// </summary>
        private void CarregaTotais()
        {
            var repositorio = RepositorioVisivel;
            // A filter counts as applied only when the counts differ. For example, 120 cities
            // narrowed to 7 by a search makes this true. A search that matches all 120 cities is
            // treated as unfiltered.
            var filtroAplicado = RepositorioVisivel.Count != _repositorio.Count;

            // Missing measures total zero instead of summing columns the database does not carry.
            var valorTotal = _virtualDatabase.PossuiValor ? repositorio.Sum(v => v.ValorTotal) : 0;
            var rentabilidadeTotal = _virtualDatabase.PossuiRentabilidade ? repositorio.Sum(v => v.RentabilidadeTotal) : 0;
            var qtdTipos = repositorio.Count;

            // Plural is chosen only when the count is above one, so both 0 and 1 use the singular
            // description.
            CidadeHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(TipoFiltro), $"{qtdTipos.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(TipoFiltro, qtdTipos > 1).ToLower()}");

            // Counts distinct states among the visible rows only. For example, 7 filtered cities
            // spread over 2 states gives 2.
            var qtdEstados = repositorio.Select(x => x.Estado).Distinct().Count();
            EstadoHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Estado), $"{qtdEstados.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(eTipo.Estado, qtdEstados > 1).ToLower()}");

            if (_virtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor", valorTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                // Unfiltered, the share is 1, meaning the whole set. Filtered, it adds up the
                // per-row shares: rows holding 0.10 and 0.05 of total value give 0.15.
                var valorPercentual = filtroAplicado ? repositorio.Sum(r => r.ValorPercentual) : 1;
                ValorPercentualHeader = new ColunaTotal("% Valor", valorPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor); ;

                var ticketMedio = CalculadoraKPI.TicketMedio(repositorio.Sum(x => x.ValorTotal), repositorio.Sum(x => x.Pedidos));
                // The ticket is always computed from the visible rows. When a filter is active,
                // the header shows "-" in text style instead of the money value.
                TicketMedioHeader = new ColunaTotal("Ticket médio", filtroAplicado ? "-" : ticketMedio.FormatAsMoney(), filtroAplicado ? eEstiloTotalColuna.Texto : eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

                var qtdProdutos = repositorio.Sum(x => x.Quantidade);
                // Filtered, it uses the visible quantity and value. Unfiltered, it asks
                // CalculadoraKPI for a figure computed from the whole database.
                var precoMedioProduto = filtroAplicado ? CalculadoraKPI.PrecoMedio(qtdProdutos, valorTotal) : CalculadoraKPI.PrecoMedio(_virtualDatabase);
                PrecoMedioProdutoHeader = new ColunaTotal("Preço médio de produto", precoMedioProduto.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

                // Computed from the database only when unfiltered. When filtered, the value is 0
                // and the header shows "-".
                var valorMedioPorDia = filtroAplicado ? 0 : CalculadoraKPI.ValorMedioPorDiaDaSemana(_virtualDatabase, valorTotal);
                ValorMedioPorDiaHeader = new ColunaTotal("Valor médio por dia de semana", filtroAplicado ? "-" : valorMedioPorDia.FormatAsMoney(), filtroAplicado ? eEstiloTotalColuna.Texto : eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

                // The totals row always shows "-" for last-sale value; it gets no aggregate.
                ValorUltimaVendaHeader = new ColunaTotal("Valor da última venda", "-", eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            if (_virtualDatabase.PossuiRentabilidade)
            {
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", rentabilidadeTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var rentabilidadePercentual = filtroAplicado ? repositorio.Sum(r => r.RentabilidadePercentual) : 1;
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", rentabilidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade)
            {
                // Guarded against division by zero. For example, rentabilidade 2,500 over valor
                // 10,000 gives 0.25, and zero value gives a margin of 0.
                var margem = valorTotal == 0 ? 0 : rentabilidadeTotal / valorTotal;
                MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            // Quantity has no availability flag, so its total and share are always rebuilt.
            var qtdTotal = repositorio.Sum(v => v.Quantidade);
            QuantidadeHeader = new ColunaTotal("Quantidade", qtdTotal.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            var qtdPercentual = filtroAplicado ? repositorio.Sum(r => r.QuantidadePercentual) : 1;
            QuantidadePercentualHeader = new ColunaTotal("% Quantidade", qtdPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            if (_virtualDatabase.PossuiLitros)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                var quantidadeLitros = repositorio.Sum(v => v.Litros);
                // Litres, kilos and metres may be fractional, so they are formatted with decimal
                // places, unlike the integer quantity.
                LitrosHeader = new ColunaTotal(descricao, quantidadeLitros.FormatAsNumericWithDecimalPlaces(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var litrosPercentual = filtroAplicado ? repositorio.Sum(r => r.LitrosPercentual) : 1;
                LitrosPercentualHeader = new ColunaTotal($"% {descricao}", litrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiQuilos)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                var quantidadeQuilos = repositorio.Sum(v => v.Quilos);
                QuilosHeader = new ColunaTotal(descricao, quantidadeQuilos.FormatAsNumericWithDecimalPlaces(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var quilosPercentual = filtroAplicado ? repositorio.Sum(r => r.QuilosPercentual) : 1;
                QuilosPercentualHeader = new ColunaTotal($"% {descricao}", quilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiMetros)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                var quantidadeMetros = repositorio.Sum(v => v.Metros);
                MetrosHeader = new ColunaTotal(descricao, quantidadeMetros.FormatAsNumericWithDecimalPlaces(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var metrosPercentual = filtroAplicado ? repositorio.Sum(r => r.MetrosPercentual) : 1;
                MetrosPercentualHeader = new ColunaTotal($"% {descricao}", metrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Valor1 to Valor5 share one pattern: a money total over the visible rows, the
            // database's plural description as the title, and a share of 1 unless a filter is
            // active.
            if (_virtualDatabase.PossuiValor1)
            {
                var valor1Total = _virtualDatabase.PossuiValor1 ? repositorio.Sum(v => v.Valor1) : 0;
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                Valor1Header = new ColunaTotal(descricao, valor1Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor1percentual = filtroAplicado ? repositorio.Sum(x => x.Valor1Percentual) : 1;
                Valor1PercentualHeader = new ColunaTotal($"% {descricao}", valor1percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor2)
            {
                var valor2Total = _virtualDatabase.PossuiValor2 ? repositorio.Sum(v => v.Valor2) : 0;
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                Valor2Header = new ColunaTotal(descricao, valor2Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor2percentual = filtroAplicado ? repositorio.Sum(x => x.Valor2Percentual) : 1;
                Valor2PercentualHeader = new ColunaTotal($"% {descricao}", valor2percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor3)
            {
                var valor3Total = _virtualDatabase.PossuiValor3 ? repositorio.Sum(v => v.Valor3) : 0;
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                Valor3Header = new ColunaTotal(descricao, valor3Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor3Percentual = filtroAplicado ? repositorio.Sum(x => x.Valor3Percentual) : 1;
                Valor3PercentualHeader = new ColunaTotal($"% {descricao}", valor3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor4)
            {
                var valor4Total = _virtualDatabase.PossuiValor4 ? repositorio.Sum(v => v.Valor4) : 0;
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                Valor4Header = new ColunaTotal(descricao, valor4Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor4percentual = filtroAplicado ? repositorio.Sum(x => x.Valor4Percentual) : 1;
                Valor4PercentualHeader = new ColunaTotal($"% {descricao}", valor4percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor5)
            {
                var valor5Total = _virtualDatabase.PossuiValor5 ? repositorio.Sum(v => v.Valor5) : 0;
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                Valor5Header = new ColunaTotal(descricao, valor5Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var valor5Percentual = filtroAplicado ? repositorio.Sum(x => x.Valor5Percentual) : 1;
                Valor5PercentualHeader = new ColunaTotal($"% {descricao}", valor5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            var qtdPedidos = repositorio.Sum(x => x.Pedidos);
            PedidosHeader = new ColunaTotal("Pedidos", qtdPedidos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            // The product count is database-wide, not per visible row, so it is shown only when
            // unfiltered.
            var qtdProdutosTotal = filtroAplicado ? 0 : _virtualDatabase.Produtos.Count();
            ProdutosHeader = new ColunaTotal("Produtos", filtroAplicado ? "-" : qtdProdutosTotal.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            // Adds each visible row's client count.
            var qtdClientes = repositorio.Sum(x => x.Clientes);
            ClientesHeader = new ColunaTotal("Clientes", qtdClientes.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            // Purchase frequency comes from the whole database and is replaced by "-" when
            // filtered.
            var diasEntrePedidos = filtroAplicado ? 0 : CalculadoraKPI.FrequenciaCompraEmDias(_virtualDatabase);
            DiasEntrePedidosHeader = new ColunaTotal("Uma venda ocorre a cada quantos dias", filtroAplicado ? "-" : diasEntrePedidos.FormatAsNumericWithDecimalPlaces(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            // Like the last-sale value, days since the last sale has no aggregate in the totals
            // row.
            DiasUltimaVendaHeader = new ColunaTotal("Dias desde a última venda", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
        }
        /// <summary>
        /// Ties each measure column's visibility to whether the database holds that measure. The
        /// derived flags (percentages, margin, KPIs) follow automatically through their getters.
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
        /// The order matters: data and totals load first, then measure columns are shown or hidden,
        /// and only then is the grid made visible.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            await AtualizaAsync();
            VisibilidadeColunas();
            DataGridVisivel = true;
            Serilog.Log.Information(Nome);
        }
        private void Permissoes(bool permiteExportar)
        {
            // With export allowed, copies include the header row; without it, clipboard copying
            // from the grid is disabled.
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
        }

        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Maps each selected row to a city Filtro using its CidadeID and Nome. ToList
            // materializes the selection before the event is raised.
            var items = dataGrid.SelectedItems.Cast<RelatorioVendasCidadeList>().Select(item => new Filtro(TipoFiltro, item.CidadeID, item.Nome));
            FiltrosSelecionadosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(items.ToList()));
        }
        public void Busca(string termo)
        {
            // Each search starts from the full _repositorio, not from the previous result, so
            // searches do not stack.
            RepositorioVisivel = _repositorio.Busca(termo).ToList();
            // Totals are recomputed for the new visible rows, and the count comparison in
            // CarregaTotais marks them as filtered whenever rows were dropped.
            CarregaTotais();
            // A non-blank term selects every visible row, which raises SelectionChanged and
            // publishes those cities as filters. A blank or whitespace term clears the selection.
            if (!string.IsNullOrWhiteSpace(termo))
                dataGrid.SelectAll();
            else
                dataGrid.UnselectAll();
        }
        /// <summary>
        /// Both of these read from the grid control through helper extensions instead of from the
        /// row lists.
        /// </summary>
        public string GetCSVContent() => dataGrid.GetCSVFromObject();
        public void CopiarConteudoParaAreaDeTransferencia() => dataGrid.Copiar();
        public async Task SaveExcelFile(string caminho)
        {
            // Guards the conversion below, which needs the grid's columns.
            if (dataGrid == null)
                throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));

            // Exports RepositorioVisivel, so an active search limits the file to the matching
            // cities. The using declaration disposes the DataTable only after the awaited save
            // completes.
            using var dataTable = dataGrid.ToDataTable(RepositorioVisivel);
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }
    }
}
