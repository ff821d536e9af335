/*
 * A WPF user control that shows a per-city activity report. It builds the full row list from the
 * virtual database on a background task and keeps a filtered copy that is bound to the grid. It
 * also computes a summary value for each column header. Load goes through UserControl_Loaded into
 * AtualizaAsync, which fills _repositorio and then RepositorioVisivel before CarregaTotais runs,
 * so totals are only valid after a load. Busca narrows the visible rows and recomputes totals.
 * Grid selection becomes city filters raised to the host through FiltrosSelecionadosAlterados.
 * Properties are auto-properties whose setters raise change notifications through the
 * PropertyChanged weaving attribute, which is how the bound headers and flags refresh.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Modulos.AberturasEPerdas;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes
{
    [AddINotifyPropertyChangedInterface]
    public partial class RelatorioAtividadeCidade : UserControl, IRelatorioAtividade
    {
        /// <summary>
        /// Source of rows, capability flags (PossuiValor, PossuiLitros, ...) and the
        /// singular/plural captions used in headers.
        /// </summary>
        private readonly Database _virtualDatabase;
        /// <summary>
        /// Full, unfiltered result of the last load; null until AtualizaAsync first completes,
        /// which PossuiResultado treats as "has results".
        /// </summary>
        private List<RelatorioAtividadeCidadeList> _repositorio;
        /// <summary>
        /// Activity types chosen by the user; passed to Lista on every reload and replaced by
        /// AtualizaTiposSelecionadosAsync.
        /// </summary>
        private eTipoAtividade[] _tiposSelecionados;
        private List<ElementoTipoAtividade> _tiposAtividades;
        /// <summary>
        /// Created in the constructor on the UI thread, so Progress&lt;T&gt; posts ProgressChanged
        /// back to that thread even though Lista reports from a Task.Run worker.
        /// </summary>
        private readonly Progress<double> _progresso;
        /// <summary>
        /// When false, UserControl_Loaded disables grid clipboard copying.
        /// </summary>
        private bool _permiteExportar;
        /// <summary>
        /// Controls whether Lista computes percentage shares and whether the percentage columns get
        /// headers and become visible.
        /// </summary>
        private bool _colunasPercentual;

        /// <summary>
        /// Bound progress value, fed by _progresso_ProgressChanged and reset to 0 at the start of
        /// each reload.
        /// </summary>
        public double Progresso { get; set; }
        public bool Carregando { get; private set; }
        /// <summary>
        /// Rows currently shown; a separate list from _repositorio so searching never alters the
        /// loaded data, and the list that totals and Excel export read.
        /// </summary>
        public List<RelatorioAtividadeCidadeList> RepositorioVisivel { get; private set; }
        /// <summary>
        /// Stays false until the first load and column visibility are done, and stays false if
        /// loading throws.
        /// </summary>
        public bool DataGridVisivel { get; set; }

        /// <summary>
        /// Each header pairs a caption with a summary value computed in CarregaTotais; headers
        /// whose capability flag is off are not assigned there and keep their previous value.
        /// </summary>
        public ColunaTotal TipoHeader { get; set; }
        public ColunaTotal CidadeHeader { get; set; }
        public ColunaTotal EstadoHeader { get; set; }
        public ColunaTotal DiasSemVendasHeader { get; set; }
        public ColunaTotal StatusHeader { get; set; }
        public ColunaTotal ValorUltimaVendaHeader { get; set; }
        public ColunaTotal UltimaVendaHeader { get; set; }
        public ColunaTotal PrimeiraVendaHeader { get; set; }
        public ColunaTotal ValorTotalHeader { get; set; }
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
        public ColunaTotal ClientesHeader { get; set; }
        public ColunaTotal ClientesPercentualHeader { get; set; }
        public ColunaTotal MargemHeader { get; set; }
        public ColunaTotal TicketMedioHeader { get; set; }
        public ColunaTotal PrecoMedioProdutoHeader { get; set; }
        public ColunaTotal TempoDeVidaHeader { get; set; }
        public ColunaTotal RepresentantesHeader { get; set; }        
        /// <summary>
        /// Visibility flags start true and are only set from the database flags by
        /// VisibilidadeColunas after the first load, so until then every column is shown.
        /// </summary>
        public bool ValorUltimaVendaVisivel { get; set; } = true;        
        public bool ValorTotalVisivel { get; set; } = true;        
        public bool ValorPercentualVisivel { get; set; } = true;        
        public bool RentabilidadeVisivel { get; set; } = true;      
        public bool RentabilidadePercentualVisivel { get; set; } = true;       
        public bool QuantidadePercentualVisivel { get; set; } = true;       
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
        public bool ClientesPercentualVisivel { get; set; } = true;  
        public bool PedidosPercentualVisivel { get; set; } = true; 
        public bool MargemVisivel { get; set; } = true;
        public bool TicketMedioVisivel { get; set; } = true;
        public bool PrecoMedioProdutoVisivel { get; set; } = true;
        public bool TempoDeVidaVisivel { get; set; } = true;
        public bool RepresentantesVisivel { get; set; } = true;
        /// <summary>
        /// Raised on every grid selection change with one city Filtro per selected row, including
        /// an empty list when the selection is cleared.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        public eModulo TipoModulo => eModulo.RelatorioAtividadeComposicaoCarteira;

        public string Nome => "Relatório de atividade de cidades";

        public eTipo TipoFiltro => eTipo.Cidade;

        public bool PermiteBusca => true;

        /// <summary>
        /// False only after a load or reload has produced an empty list; before the first load it
        /// is true.
        /// </summary>
        public bool PossuiResultado => _repositorio == null || _repositorio.Any();

        public bool PainelVisivel { get; set; }

        public bool PossuiPainel => false;

        public bool PermiteVisualizarDetalheCliente => false;

        /// <summary>
        /// Casts each tipos entry to ElementoTipoAtividade, so any other IElementoTipoAtividade
        /// implementation makes ToList throw InvalidCastException here.
        /// </summary>
        public RelatorioAtividadeCidade(Database virtualDatabase, List<IElementoTipoAtividade> tiposAtividades,
            eTipoAtividade[] tiposSelecionados, bool permiteExportar, bool colunasPercentual)
        {
            InitializeComponent();
            _virtualDatabase = virtualDatabase;
            _tiposAtividades = tiposAtividades.Cast<ElementoTipoAtividade>().ToList();
            _tiposSelecionados = tiposSelecionados;
            _permiteExportar = permiteExportar;
            _colunasPercentual = colunasPercentual;
            _progresso = new Progress<double>();
            // Subscribed once for the control's lifetime; every reload reuses the same Progress
            // instance.
            _progresso.ProgressChanged += _progresso_ProgressChanged;
        }

        private void _progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

        /// <summary>
        /// Builds every header summary from RepositorioVisivel and compares its size to
        /// _repositorio, so both lists must be non-null. It is only called after AtualizaAsync or
        /// Busca has set them.
        /// </summary>
        private void CarregaTotais()
        {
            var registros = RepositorioVisivel;
            // When nothing is filtered out, percentage totals are forced to 1 (100%) instead of
            // summed. With a filter they are the sum of the visible rows' shares, e.g. two cities
            // at 0.10 and 0.25 show 35%.
            var totaisIguais = RepositorioVisivel.Count == _repositorio.Count;

            var somaQuantidade = registros.Sum(r => r.Quantidade);
            var cidadesQuantidade = registros.Count;
            // Singular caption with a count-aware description, e.g. 12 rows give "12" plus the
            // plural form in lower case; 0 or 1 uses the singular form.
            CidadeHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Cidade), cidadesQuantidade.FormatAsNumeric() + " " + _virtualDatabase.DescricaoTipo(eTipo.Cidade, cidadesQuantidade > 1).ToLower());

            // Counts distinct states among visible rows, so several cities in one state add 1.
            var estadosQuantidade = registros.Select(r => r.Estado).Distinct().Count();
            EstadoHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Estado), estadosQuantidade.FormatAsNumeric() + " " + _virtualDatabase.DescricaoTipo(eTipo.Estado, estadosQuantidade > 1).ToLower());

            var tipoQuantidade = registros.Select(r => r.Tipo).Distinct().Count();
            // Appends "s" only above one, so 0 and 1 both read "tipo".
            TipoHeader = new ColunaTotal("Tipo", $"{tipoQuantidade} tipo{(tipoQuantidade > 1 ? "s" : "")}");
            StatusHeader = new ColunaTotal("Motivo", "-");

            var clientes = registros.Sum(r => r.Clientes);
            ClientesHeader = new ColunaTotal("Clientes", clientes.FormatAsNumeric() + " " + _virtualDatabase.DescricaoTipo(eTipo.Cliente, clientes > 1).ToLower(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            if (_colunasPercentual)
            {
                // Only computed when percentages exist, matching the visibility rule for this
                // column.
                var clientesPercentual = totaisIguais ? 1 : registros.Sum(r => r.ClientesPercentual);
                ClientesPercentualHeader = new ColunaTotal("% Clientes", clientesPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            // Per-row value; no meaningful total, so the header shows "-".
            if (_virtualDatabase.PossuiValor)
                ValorUltimaVendaHeader = new ColunaTotal("Valor da última venda", "-", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            DiasSemVendasHeader = new ColunaTotal("Última venda há (dias)", "-", eEstiloTotalColuna.Numerico, eCorDestaque.Neutro);
            // The count check avoids calling Max on an empty list and makes the header fall back
            // to "-" when a search matches nothing.
            UltimaVendaHeader = new ColunaTotal("Data da última venda", (registros.Count > 0 ? registros.Max(r => r.UltimaVenda) : (DateOnly?)null)?.ToShortDateString() ?? "-", eEstiloTotalColuna.Texto, eCorDestaque.Valor);
            PrimeiraVendaHeader = new ColunaTotal("Data da primeira venda", (registros.Count > 0 ? registros.Min(r => r.PrimeiraVenda) : (DateOnly?)null)?.ToShortDateString() ?? "-", eEstiloTotalColuna.Texto, eCorDestaque.Valor);

            var pedidos = registros.Sum(r => r.Pedidos);
            PedidosHeader = new ColunaTotal("Pedidos", pedidos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            if (_colunasPercentual)
            {
                var pedidosPercentual = totaisIguais ? 1 : registros.Sum(r => r.PedidosPercentual);
                PedidosPercentualHeader = new ColunaTotal("% Pedidos", pedidosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            // Kept at zero outside their blocks so the margin block below reads defined sums; it
            // only runs when both flags are true, so the zeros are never used there.
            var somaValor = 0M;
            var somaRentabilidade = 0M;
            if (_virtualDatabase.PossuiValor)
            {
                somaValor = registros.Sum(r => r.ValorTotal);
                ValorTotalHeader = new ColunaTotal("Valor total", somaValor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                if (_colunasPercentual)
                {
                    var valorPercentual = totaisIguais ? 1 : registros.Sum(r => r.ValorPercentual);
                    ValorPercentualHeader = new ColunaTotal("% Valor", valorPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                }
                // Guarded against zero orders, e.g. 10,000.00 over 40 orders gives 250.00, and no
                // orders gives 0.
                var ticketMedio = pedidos != 0 ? somaValor / pedidos : 0;
                TicketMedioHeader = new ColunaTotal("Ticket médio", ticketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
                // Uses the same quantity total shown in QuantidadeHeader, summed at the top of the
                // method.
                var precoMedio = CalculadoraKPI.PrecoMedio(somaQuantidade, somaValor);
                PrecoMedioProdutoHeader = new ColunaTotal("Preço médio de produto", precoMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            if (_virtualDatabase.PossuiRentabilidade)
            {
                somaRentabilidade = registros.Sum(r => r.Rentabilidade);
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", somaRentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                // Computed whenever rentabilidade exists, regardless of _colunasPercentual;
                // whether the column shows is decided in VisibilidadeColunas.
                var rentabilidadePercentual = totaisIguais ? 1 : registros.Sum(r => r.RentabilidadePercentual);
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", rentabilidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade)
            {
                // Needs both sums from the previous two blocks, which is why it follows them and
                // checks both flags.
                var margem = CalculadoraKPI.Margem(somaValor, somaRentabilidade);
                MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            // Quantity has no capability flag and is always totalled.
            QuantidadeHeader = new ColunaTotal("Quantidade", somaQuantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            if (_colunasPercentual)
            {
                var quantidadePercentual = totaisIguais ? 1 : registros.Sum(r => r.QuantidadePercentual);
                QuantidadePercentualHeader = new ColunaTotal("% Quantidade", quantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiLitros)
            {
                // Caption comes from the database's plural description, and the percentage caption
                // reuses it with a "% " prefix.
                var litrosLegenda = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                var somaLitros = registros.Sum(r => r.Litros);
                // Measure totals are shown with two decimal places, unlike the integer-style
                // numeric totals above.
                LitrosHeader = new ColunaTotal(litrosLegenda, somaLitros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var litrosPercentual = totaisIguais ? 1 : registros.Sum(r => r.LitrosPercentual);
                LitrosPercentualHeader = new ColunaTotal("% " + litrosLegenda, litrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiQuilos)
            {
                var quilosLegenda = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                var somaQuilos = registros.Sum(r => r.Quilos);
                QuilosHeader = new ColunaTotal(quilosLegenda, somaQuilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var quilosPercentual = totaisIguais ? 1 : registros.Sum(r => r.QuilosPercentual);
                QuilosPercentualHeader = new ColunaTotal("% " + quilosLegenda, quilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiMetros)
            {
                var metrosLegenda = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                var somaMetros = registros.Sum(r => r.Metros);
                MetrosHeader = new ColunaTotal(metrosLegenda, somaMetros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var metrosPercentual = totaisIguais ? 1 : registros.Sum(r => r.MetrosPercentual);
                MetrosPercentualHeader = new ColunaTotal("% " + metrosLegenda, metrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Valor1 to Valor5 follow one pattern: a money total plus a share total, each only
            // when the database reports that value.
            if (_virtualDatabase.PossuiValor1)
            {
                var valorLegenda = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                var somaValor1 = registros.Sum(r => r.Valor1);
                Valor1Header = new ColunaTotal(valorLegenda, somaValor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var somaValor1Percentual = totaisIguais ? 1 : registros.Sum(r => r.Valor1Percentual);
                Valor1PercentualHeader = new ColunaTotal("% " + valorLegenda, somaValor1Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor2)
            {
                var valorLegenda = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                var somaValor2 = registros.Sum(r => r.Valor2);
                Valor2Header = new ColunaTotal(valorLegenda, somaValor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var somaValor2Percentual = totaisIguais ? 1 : registros.Sum(r => r.Valor2Percentual);
                Valor2PercentualHeader = new ColunaTotal("% " + valorLegenda, somaValor2Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor3)
            {
                var valorLegenda = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                var somaValor3 = registros.Sum(r => r.Valor3);
                Valor3Header = new ColunaTotal(valorLegenda, somaValor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var somaValor3Percentual = totaisIguais ? 1 : registros.Sum(r => r.Valor3Percentual);
                Valor3PercentualHeader = new ColunaTotal("% " + valorLegenda, somaValor3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor4)
            {
                var valorLegenda = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                var somaValor4 = registros.Sum(r => r.Valor4);
                Valor4Header = new ColunaTotal(valorLegenda, somaValor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var somaValor4Percentual = totaisIguais ? 1 : registros.Sum(r => r.Valor4Percentual);
                Valor4PercentualHeader = new ColunaTotal("% " + valorLegenda, somaValor4Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor5)
            {
                var valorLegenda = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                var somaValor5 = registros.Sum(r => r.Valor5);
                Valor5Header = new ColunaTotal(valorLegenda, somaValor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var somaValor5Percentual = totaisIguais ? 1 : registros.Sum(r => r.Valor5Percentual);
                Valor5PercentualHeader = new ColunaTotal("% " + valorLegenda, somaValor5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Per-city span with no aggregate, so the value is "-"; the last argument carries the
            // column's explanatory text.
            TempoDeVidaHeader = new ColunaTotal("Tempo de vida (em dias)", "-", eEstiloTotalColuna.Texto, eCorDestaque.KPI, "Dias entre a primeira e última venda que ocorreu na cidade");

            // The representative count is the database's whole set, shown only for the unfiltered
            // list; under a search the header shows "-".
            var representantesQuantidade = totaisIguais ? _virtualDatabase.Representantes.Count() : 0;
            RepresentantesHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoPlural(eTipo.Representante), totaisIguais ? representantesQuantidade.FormatAsNumeric() + " " + _virtualDatabase.DescricaoTipo(eTipo.Representante, representantesQuantidade > 1).ToLower() : "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        }

        /// <summary>
        /// Derives column visibility from the database capability flags; each percentage column
        /// also needs _colunasPercentual. It is run once, after the first load in
        /// UserControl_Loaded.
        /// </summary>
        private void VisibilidadeColunas()
        {
            // Chained assignment: these four columns all depend only on PossuiValor.
            ValorUltimaVendaVisivel = ValorTotalVisivel = TicketMedioVisivel = PrecoMedioProdutoVisivel = _virtualDatabase.PossuiValor;
            ValorPercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor;

            RentabilidadeVisivel = _virtualDatabase.PossuiRentabilidade;
            RentabilidadePercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiRentabilidade;
            
            // Margin needs both value and profitability, matching the condition used for
            // MargemHeader.
            MargemVisivel = _virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade;

            ClientesPercentualVisivel = _colunasPercentual;

            QuantidadePercentualVisivel = _colunasPercentual;

            PedidosPercentualVisivel = _colunasPercentual;

            LitrosVisivel = _virtualDatabase.PossuiLitros;
            LitrosPercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiLitros;

            QuilosVisivel = _virtualDatabase.PossuiQuilos;
            QuilosPercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiQuilos;

            MetrosVisivel = _virtualDatabase.PossuiMetros;
            MetrosPercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiMetros;

            Valor1Visivel = _virtualDatabase.PossuiValor1;
            Valor1PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor1;

            Valor2Visivel = _virtualDatabase.PossuiValor2;
            Valor2PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor2;

            Valor3Visivel = _virtualDatabase.PossuiValor3;
            Valor3PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor3;

            Valor4Visivel = _virtualDatabase.PossuiValor4;
            Valor4PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor4;

            Valor5Visivel = _virtualDatabase.PossuiValor5;
            Valor5PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor5;
        }

        /// <summary>
        /// Async void event handler, so it catches everything itself; otherwise an exception after
        /// the await would escape to the dispatcher.
        /// </summary>
        private async void UserControl_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                if (!_permiteExportar)
                {
                    // Done before loading so copying is blocked from the first moment rows appear.
                    dataGridCidades.ClipboardCopyMode = DataGridClipboardCopyMode.None;
                }
                // Data must be loaded before visibility is set and the grid revealed, so the grid
                // never shows with default visibility or empty totals.
                await AtualizaAsync();
                VisibilidadeColunas();
                DataGridVisivel = true;
                // Logging and telemetry only run after a successful load; the catch path records
                // the error instead and leaves the grid hidden.
                Log.Information(Nome);
                TelemetriaStorage.RegistrarEvento($"Relatório de atividade por cidade");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar módulo {Nome}", Nome);
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
            }
        }

        /// <summary>
        /// Filters the full list, never the previous result, so each search starts fresh; calling
        /// it before the first load fails because _repositorio is still null.
        /// </summary>
        public void Busca(string termo)
        {
            RepositorioVisivel = _repositorio.Busca(termo).ToList();
            CarregaTotais();
            if (!string.IsNullOrWhiteSpace(termo))
            {
                // Selecting all matches fires SelectionChanged, so a search also publishes every
                // matching city as a filter; clearing the term unselects and publishes an empty
                // filter list.
                dataGridCidades.SelectAll();
            }
            else
            {
                dataGridCidades.UnselectAll();
            }
        }

        /// <summary>
        /// Exports from the grid itself, so the CSV follows the grid's current rows.
        /// </summary>
        public string GetCSVContent() => dataGridCidades.GetCSVFromObject();

        private void dataGridCidades_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Maps each selected row to a city filter of ID and name; deferred until ToList below.
            var itensSelecionados = dataGridCidades.SelectedItems.Cast<RelatorioAtividadeCidadeList>().Select(item => new Filtro(eTipo.Cidade, item.CidadeID, item.CidadeNome));
            FiltrosSelecionadosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(itensSelecionados.ToList()));
        }

        /// <summary>
        /// Sets the loading state, builds the rows off the UI thread with progress reporting, then
        /// resets the visible list to the full result and recomputes totals. Any active search
        /// filter is dropped on reload.
        /// </summary>
        public async Task AtualizaAsync()
        {
            Progresso = 0;
            Carregando = true;

            // Only the list construction runs on the worker; the continuation returns to the UI
            // thread's context, so the bound properties below are set on that thread.
            await Task.Run(() => _repositorio = RelatorioAtividadeCidadeList.Lista(_virtualDatabase, _tiposSelecionados, _tiposAtividades, _colunasPercentual, _progresso).ToList());

            // A copy, so later Busca calls replace RepositorioVisivel without touching
            // _repositorio.
            RepositorioVisivel = _repositorio.ToList();
            CarregaTotais();
            Carregando = false;
            // Raised after totals are ready, so handlers see consistent rows and headers.
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGridCidades.Copiar();
        }

        /// <summary>
        /// The table is built from RepositorioVisivel, so the saved file contains only rows
        /// matching the current search.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
        {
            await ExcelHelpers.SaveExcelFileAsync(dataGridCidades.ToDataTable(RepositorioVisivel), caminho);
        }

        /// <summary>
        /// Replaces both the selected types and the type definitions, with the same cast rule as
        /// the constructor, then runs a full reload.
        /// </summary>
        public async Task AtualizaTiposSelecionadosAsync(eTipoAtividade[] tiposSelecionados, List<IElementoTipoAtividade> tiposAtividades)
        {
            _tiposSelecionados = tiposSelecionados;
            _tiposAtividades = tiposAtividades.Cast<ElementoTipoAtividade>().ToList();
            await AtualizaAsync();
        }
    }
}
