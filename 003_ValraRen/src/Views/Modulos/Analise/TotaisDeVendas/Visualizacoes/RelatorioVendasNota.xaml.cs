/*
 * Loads per-note sales rows from a virtual database on a background task and shows them in a grid,
 * with summary totals in the column headers. A load sets the shared state in order: `_repositorio`
 * gets the full result, `RepositorioVisivel` gets a copy of it, and `CarregaTotais` rebuilds every
 * header from the visible rows. A search only replaces the visible copy from the full list and
 * recomputes the totals. Column visibility comes from the database's active types and is applied
 * once each load on `Loaded` completes. Row selection becomes note filters raised to the host, and
 * the grid's current contents can be copied, exported as CSV or saved to Excel.
 */
using Microsoft.Win32;
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using System.Data;
using System.Windows;
using System.Windows.Controls;


namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    /// <summary>
    /// Interação lógica para RelatorioVendasNota.xaml
    /// </summary>
    [AddINotifyPropertyChangedInterface]
    public partial class RelatorioVendasNota : UserControl, IRelatorioVendas
    {
        /// <summary>
        /// Full, unfiltered result of the last load; null until the first `AtualizaAsync` finishes,
        /// which `PossuiResultado` treats as "still has results".
        /// </summary>
        List<RelatorioVendasNotaList> _repositorio;
        /// <summary>
        /// Created in the constructor, so on the UI thread; `Progress&lt;T&gt;` posts its callbacks
        /// to the context captured at construction, so `Progresso` is updated on the UI thread even
        /// though reporting happens inside `Task.Run`.
        /// </summary>
        readonly Progress<double> _progresso;
        public double Progresso { get; set; }
        public bool Carregando { get; private set; }
        /// <summary>
        /// Rows currently shown; always a separate list from `_repositorio`, so a search never
        /// alters the full data. `CarregaTotais` and `SaveExcelFile` read this list.
        /// </summary>
        public List<RelatorioVendasNotaList> RepositorioVisivel { get; private set; }
        public bool DataGridVisivel { get; set; }
        /// <summary>
        /// Set only by `Permissoes` at construction, from the export permission passed in.
        /// </summary>
        public DataGridClipboardCopyMode TipoCopiaDatagrid { get; set; }
        public Database VirtualDatabase { get; set; }

        /// <summary>
        /// Header totals rebuilt by `CarregaTotais`; headers for measures the database lacks are
        /// never assigned and keep their previous value, and the additional field headers become
        /// null when their type is inactive.
        /// </summary>
        public ColunaTotal NotaHeader { get; set; }
        public ColunaTotal ClienteHeader { get; set; }
        public ColunaTotal EmissaoHeader { get; set; }
        public ColunaTotal ItensHeader { get; set; }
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
        public ColunaTotal MargemHeader { get; set; }
        public ColunaTotal PrecoMedioProdutoHeader { get; set; }
        public ColunaTotal FilialHeader { get; set; }
        public ColunaTotal RegiaoHeader { get; set; }
        public ColunaTotal RepresentanteHeader { get; set; }
        public ColunaTotal GerenteHeader { get; set; }
        public ColunaTotal CanalHeader { get; set; }
        public ColunaTotal SegmentoHeader { get; set; }
        public ColunaTotal CoringaHeader { get; set; }
        public ColunaTotal Campo1Header { get; set; }
        public ColunaTotal Campo2Header { get; set; }
        public ColunaTotal Campo3Header { get; set; }
        public ColunaTotal Campo4Header { get; set; }
        public ColunaTotal Campo5Header { get; set; }

        /// <summary>
        /// Every flag starts true, so all columns show until `VisibilidadeColunas` replaces them
        /// with the database's active types after the first load.
        /// </summary>
        public bool NotaVisivel { get; set; } = true;
        public bool ClienteVisivel { get; set; } = true;
        public bool EmissaoVisivel { get; set; } = true;
        public bool ItensVisivel { get; set; } = true;
        public bool ValorVisivel { get; set; } = true;
        /// <summary>
        /// Each percentage column needs both its base column and the shared
        /// `ExibeColunasPercentual` switch to be on.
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
        /// <summary>
        /// Margin is rentabilidade divided by valor, so it shows only when both exist, matching the
        /// condition under which `CarregaTotais` builds `MargemHeader`.
        /// </summary>
        public bool MargemVisivel => ValorVisivel && RentabilidadeVisivel;
        /// <summary>
        /// The average product price is derived from valor, so its visibility follows valor alone.
        /// </summary>
        public bool PrecoMedioProdutoVisivel => ValorVisivel;
        public bool FilialVisivel { get; set; } = true;
        public bool RegiaoVisivel { get; set; } = true;
        public bool RepresentanteVisivel { get; set; } = true;
        public bool GerenteVisivel { get; set; } = true;
        public bool CanalVisivel { get; set; } = true;
        public bool SegmentoVisivel { get; set; } = true;
        public bool CoringaVisivel { get; set; } = true;
        public bool Campo1Visivel { get; set; } = true;
        public bool Campo2Visivel { get; set; } = true;
        public bool Campo3Visivel { get; set; } = true;
        public bool Campo4Visivel { get; set; } = true;
        public bool Campo5Visivel { get; set; } = true;

        /// <summary>
        /// Shared switch ANDed into every percentage column's visibility; it defaults to true.
        /// </summary>
        public bool ExibeColunasPercentual { get; set; } = true;

        /// <summary>
        /// Raised from `dataGrid_SelectionChanged` with one filter per selected row.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;

        public eModulo TipoModulo => eModulo.DashboardVendas;

        public bool PermiteBusca => true;

        public Cyreren.Services.Model.eTipo TipoFiltro => Cyreren.Services.Model.eTipo.NF;

        public string Nome => "Relatório de vendas por nota";

        /// <summary>
        /// Checks the full list, not the visible one: it is true before any load and whenever the
        /// load returned rows. It is false only after a load returned none, whatever the current
        /// search.
        /// </summary>
        public bool PossuiResultado => _repositorio is null || _repositorio.Any();

        public bool PainelVisivel { get; set; }

        public bool PossuiPainel => false;

        /// <summary>
        /// Raised at the end of `AtualizaAsync`, after totals are rebuilt and `Carregando` is
        /// cleared.
        /// </summary>
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        /// <summary>
        /// Stores the database and wires progress before anything loads; data is fetched only when
        /// the control's `Loaded` event fires or a caller awaits `AtualizaAsync`.
        /// </summary>
        public RelatorioVendasNota(Database database, bool permiteExportar)
        {
            InitializeComponent();

            VirtualDatabase = database;

            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            // Clipboard behaviour is fixed here from the permission and not revisited later.
            Permissoes(permiteExportar);
        }

        private void _progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

        /// <summary>
        /// Reloads the report: resets progress, flags loading, fetches rows off the UI thread, then
        /// rebuilds the visible list and totals back on the caller's context.
        /// </summary>
        public async Task AtualizaAsync()
        {
            Progresso = 0;
            Carregando = true;

            // Both the enumeration and the `ToList` run on the thread pool, so the whole query
            // executes there, and `_repositorio` is assigned before the await resumes.
            await Task.Run(() => { return _repositorio = RelatorioVendasNotaList.Lista(VirtualDatabase, _progresso).ToList(); });

            // Takes a fresh copy so later searches filter from the intact full list.
            RepositorioVisivel = _repositorio.ToList();

            // Totals must follow the visible list assignment, because they read
            // `RepositorioVisivel` and compare its count with `_repositorio`.
            CarregaTotais();

            Carregando = false;

            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Recomputes every header total from `RepositorioVisivel`; measures are summed only when
        /// the database reports them. Percentages are either summed from the rows or shown as 100%
        /// depending on whether a filter is active.
        /// </summary>
        void CarregaTotais()
        {
            var list = RepositorioVisivel;

            // Compares row counts only: with 100 rows loaded and a search leaving 30, row
            // percentages are summed. A search that matches all 100 counts as unfiltered and shows
            // 100%.
            bool MostraPercentual = RepositorioVisivel.Count != _repositorio.Count;

            // Measures the database lacks are zero here and their headers are skipped below, so
            // the zero is never displayed.
            decimal valor = VirtualDatabase.PossuiValor ? list.Sum(v => v.Valor) : decimal.Zero;
            decimal rentabilidade = VirtualDatabase.PossuiRentabilidade ? list.Sum(v => v.Rentabilidade) : decimal.Zero;
            decimal valor1 = VirtualDatabase.PossuiValor1 ? list.Sum(v => v.Valor1) : decimal.Zero;
            decimal valor2 = VirtualDatabase.PossuiValor2 ? list.Sum(v => v.Valor2) : decimal.Zero;
            decimal valor3 = VirtualDatabase.PossuiValor3 ? list.Sum(v => v.Valor3) : decimal.Zero;
            decimal valor4 = VirtualDatabase.PossuiValor4 ? list.Sum(v => v.Valor4) : decimal.Zero;
            decimal valor5 = VirtualDatabase.PossuiValor5 ? list.Sum(v => v.Valor5) : decimal.Zero;
            double quantidade = list.Sum(v => v.Quantidade);

            int pedidos = list.Count;
            // Exactly one row reads "pedido"; zero or several read "pedidos".
            string descricaoPedidos = pedidos == 1 ? "pedido" : "pedidos";

            NotaHeader = new ColunaTotal("Pedido", $"{pedidos.FormatAsNumeric()} {descricaoPedidos}");

            // Counts distinct client IDs; the description is plural only above one, so zero and
            // one use the singular.
            int clientes = list.Select(r => r.ClienteID).Distinct().Count();
            ClienteHeader = new ColunaTotal("Cliente", $"{clientes.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Cliente, clientes > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            // The `pedidos == 0` guard keeps Min/Max from running on an empty list; with no rows
            // the header text is just the separator between two empty dates.
            string emissaoMinDate = pedidos == 0 ? "" : string.Format("{0:dd/MM/yyyy}", list.Min(r => r.Emissao));
            string emissaoMaxDate = pedidos == 0 ? "" : string.Format("{0:dd/MM/yyyy}", list.Max(r => r.Emissao));
            EmissaoHeader = new ColunaTotal("Emissão", $"{emissaoMinDate} à {emissaoMaxDate}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            if (VirtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor", valor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                // Under a filter the row shares are summed, e.g. three rows at 0.10, 0.05 and 0.15
                // give 0.30. Without a filter the share is the constant 1, formatted as a
                // percentage.
                float valorPercentual = MostraPercentual ? list.Sum(r => r.ValorPercentual) : 1;
                ValorPercentualHeader = new ColunaTotal("% Valor", valorPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                // Filtered, the average comes from the visible quantity and value; unfiltered, it
                // is taken from the database as a whole.
                decimal precoMedioProduto = MostraPercentual ? CalculadoraKPI.PrecoMedio(quantidade, valor) : CalculadoraKPI.PrecoMedio(VirtualDatabase);
                PrecoMedioProdutoHeader = new ColunaTotal("Preço médio de produto", precoMedioProduto.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            if (VirtualDatabase.PossuiRentabilidade)
            {
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", rentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                float rentabilidadePercentual = MostraPercentual ? list.Sum(r => r.RentabilidadePercentual) : 1;
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", rentabilidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor && VirtualDatabase.PossuiRentabilidade)
            {
                // A zero value yields a 0 margin instead of dividing by zero; otherwise
                // rentabilidade 250 over valor 1000 gives 0.25, shown as a percentage.
                decimal margem = valor == 0 ? 0.00M : rentabilidade / valor;
                MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            // Quantity is built unconditionally, unlike the other measures, using the sum computed
            // at the top.
            QuantidadeHeader = new ColunaTotal("Quantidade", quantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            float quantidadePercentual = MostraPercentual ? list.Sum(r => r.QuantidadePercentual) : 1;
            QuantidadePercentualHeader = new ColunaTotal("% Quantidade", quantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            if (VirtualDatabase.PossuiQuilos)
            {
                // The database supplies the plural label, used both as the header title and,
                // prefixed with "% ", as the percentage title.
                string quilosDescricao = VirtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Quilos);
                double quilosTotal = VirtualDatabase.PossuiQuilos ? list.Sum(r => r.Quilos) : 0;
                // Weights are shown with two decimal places, unlike quantity.
                QuilosHeader = new ColunaTotal(quilosDescricao, quilosTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                float quilosPercentual = MostraPercentual ? list.Sum(r => r.QuilosPercentual) : 1;
                QuilosPercentualHeader = new ColunaTotal($"% {quilosDescricao}", quilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiLitros)
            {
                string litrosDescricao = VirtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Litros);
                double litrosTotal = VirtualDatabase.PossuiLitros ? list.Sum(r => r.Litros) : 0;
                LitrosHeader = new ColunaTotal(litrosDescricao, litrosTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                float litrosPercentual = MostraPercentual ? list.Sum(r => r.LitrosPercentual) : 1;
                LitrosPercentualHeader = new ColunaTotal($"% {litrosDescricao}", litrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiMetros)
            {
                string metrosDescricao = VirtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Metros);
                double metrosTotal = VirtualDatabase.PossuiMetros ? list.Sum(r => r.Metros) : 0;
                MetrosHeader = new ColunaTotal(metrosDescricao, metrosTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                float metrosPercentual = MostraPercentual ? list.Sum(r => r.MetrosPercentual) : 1;
                MetrosPercentualHeader = new ColunaTotal($"% {metrosDescricao}", metrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor1)
            {
                // The extra value columns take their titles from the database. Their totals were
                // summed at the top only when the matching flag is set.
                string valor1Descricao = VirtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor1);
                Valor1Header = new ColunaTotal(valor1Descricao, valor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                float valor1Percentual = MostraPercentual ? list.Sum(x => x.Valor1Percentual) : 1;
                Valor1PercentualHeader = new ColunaTotal($"% {valor1Descricao}", valor1Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor2)
            {
                string valor2Descricao = VirtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor2);
                Valor2Header = new ColunaTotal(valor2Descricao, valor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                float valor2Percentual = MostraPercentual ? list.Sum(x => x.Valor2Percentual) : 1;
                Valor2PercentualHeader = new ColunaTotal($"% {valor2Descricao}", valor2Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor3)
            {
                string valor3Descricao = VirtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor3);
                Valor3Header = new ColunaTotal(valor3Descricao, valor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                float valor3Percentual = MostraPercentual ? list.Sum(x => x.Valor3Percentual) : 1;
                Valor3PercentualHeader = new ColunaTotal($"% {valor3Descricao}", valor3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor4)
            {
                string valor4Descricao = VirtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor4);
                Valor4Header = new ColunaTotal(valor4Descricao, valor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                float valor4Percentual = MostraPercentual ? list.Sum(x => x.Valor4Percentual) : 1;
                Valor4PercentualHeader = new ColunaTotal($"% {valor4Descricao}", valor4Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor5)
            {
                string valor5Descricao = VirtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor5);
                Valor5Header = new ColunaTotal(valor5Descricao, valor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                float valor5Percentual = MostraPercentual ? list.Sum(x => x.Valor5Percentual) : 1;
                Valor5PercentualHeader = new ColunaTotal($"% {valor5Descricao}", valor5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Sums each note's item count, so the header shows the total number of items across
            // all visible notes.
            int itens = list.Sum(r => r.Itens);
            ItensHeader = new ColunaTotal("Itens", itens.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

            // Counts distinct branch values among visible rows; the title uses the singular label,
            // the count text the plural label only when above one.
            int filiais = list.Select(r => r.Filial).Distinct().Count();
            FilialHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoSingular(Cyreren.Services.Model.eTipo.Filial), $"{filiais.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Filial, filiais > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            int regioes = list.Select(r => r.Regiao).Distinct().Count();
            RegiaoHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoSingular(Cyreren.Services.Model.eTipo.Regiao), $"{regioes.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Regiao, regioes > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            int representantes = list.Select(r => r.Representante).Distinct().Count();
            RepresentanteHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoSingular(Cyreren.Services.Model.eTipo.Representante), $"{representantes.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Representante, representantes > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            int gerentes = list.Select(r => r.Gerente).Distinct().Count();
            GerenteHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoSingular(Cyreren.Services.Model.eTipo.Gerente), $"{gerentes.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Gerente, gerentes > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            int canais = list.Select(r => r.Canal).Distinct().Count();
            CanalHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoSingular(Cyreren.Services.Model.eTipo.Canal), $"{canais.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Canal, canais > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            int segmentos = list.Select(r => r.Segmento).Distinct().Count();
            SegmentoHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoSingular(Cyreren.Services.Model.eTipo.Segmento), $"{segmentos.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Segmento, segmentos > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            int coringas = list.Select(r => r.Coringa).Distinct().Count();
            CoringaHeader = new ColunaTotal(VirtualDatabase.DescricaoTipoSingular(Cyreren.Services.Model.eTipo.Coringa), $"{coringas.FormatAsNumeric()} {VirtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Coringa, coringas > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            // Each additional field header is built by the local function below and is null when
            // that field's type is inactive.
            Campo1Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo1, vm => vm.Campo1);
            Campo2Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo2, vm => vm.Campo2);
            Campo3Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo3, vm => vm.Campo3);
            Campo4Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo4, vm => vm.Campo4);
            Campo5Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo5, vm => vm.Campo5);

            // Counts distinct values read by the selector from the visible rows captured from the
            // enclosing method. Exactly one uses the singular label and any other count, zero
            // included, the plural; the number is printed without `FormatAsNumeric`.
            ColunaTotal FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo tipo, Func<RelatorioVendasNotaList, string> getValorFromVM)
            {
                if (VirtualDatabase.TipoEstaAtivo(tipo))
                {
                    int campos = list.Select(getValorFromVM).Distinct().Count();
                    var descCampoSingular = VirtualDatabase.DescricaoTipoSingular(tipo);
                    var descCampoPlural = VirtualDatabase.DescricaoTipoPlural(tipo);

                    return new ColunaTotal(descCampoSingular, $"{campos} {(campos == 1 ? descCampoSingular : descCampoPlural).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
                }

                return null;
            }
        }

        /// <summary>
        /// Load first, then apply column visibility, then reveal the grid, so the grid appears with
        /// data and the right columns. WPF can raise `Loaded` again when the control is
        /// re-attached, which repeats the whole load.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            await AtualizaAsync();

            VisibilidadeColunas();
            DataGridVisivel = true;

            // Logs the report name after each completed load.
            Log.Information(Nome);
        }

        /// <summary>
        /// `IncludeHeader` copies column headers with the selected rows; `None` disables copying
        /// from the grid.
        /// </summary>
        void Permissoes(bool permiteExportar)
        {
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
        }

        /// <summary>
        /// Replaces the default-true flags with the database's active types; the derived
        /// percentage, margin and average-price flags follow from these. Emissão and Itens are not
        /// touched and stay visible.
        /// </summary>
        void VisibilidadeColunas()
        {
            NotaVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.NF);
            ClienteVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Cliente);
            ValorVisivel = VirtualDatabase.PossuiValor;
            RentabilidadeVisivel = VirtualDatabase.PossuiRentabilidade;
            QuilosVisivel = VirtualDatabase.PossuiQuilos;
            LitrosVisivel = VirtualDatabase.PossuiLitros;
            MetrosVisivel = VirtualDatabase.PossuiMetros;
            Valor1Visivel = VirtualDatabase.PossuiValor1;
            Valor2Visivel = VirtualDatabase.PossuiValor2;
            Valor3Visivel = VirtualDatabase.PossuiValor3;
            Valor4Visivel = VirtualDatabase.PossuiValor4;
            Valor5Visivel = VirtualDatabase.PossuiValor5;
            FilialVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Filial);
            RegiaoVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Regiao);
            RepresentanteVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Representante);
            GerenteVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Gerente);
            CanalVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Canal);
            SegmentoVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Segmento);
            CoringaVisivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Coringa);
            Campo1Visivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo1);
            Campo2Visivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo2);
            Campo3Visivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo3);
            Campo4Visivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo4);
            Campo5Visivel = VirtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo5);
        }

        /// <summary>
        /// Maps every selected row to a note filter built from its sale ID and note, so an empty
        /// selection raises an empty filter list.
        /// </summary>
        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            List<Cyreren.Services.Model.Filtro> filtros = dataGrid.SelectedItems.Cast<RelatorioVendasNotaList>().Select(item => new Cyreren.Services.Model.Filtro(TipoFiltro, item.VendaID, item.Nota)).ToList();

            FiltrosSelecionadosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
        }

        /// <summary>
        /// Filters the full list each time, so successive terms do not narrow each other, then
        /// recomputes totals for the matching rows.
        /// </summary>
        public void Busca(string termo)
        {
            RepositorioVisivel = _repositorio.Busca(termo).ToList();

            CarregaTotais();

            // A non-blank term selects every visible row, which through `SelectionChanged` raises
            // filters for all matches; a blank term clears the selection and the filters.
            if (!string.IsNullOrWhiteSpace(termo))
                dataGrid.SelectAll();
            else
                dataGrid.UnselectAll();
        }

        /// <summary>
        /// Builds CSV from the grid itself, so it reflects the grid's current rows and columns.
        /// </summary>
        public string GetCSVContent() => dataGrid.GetCSVFromObject();

        /// <summary>
        /// Copies through the grid extension, which works with the clipboard mode set in
        /// `Permissoes`.
        /// </summary>
        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGrid.Copiar();
        }

        /// <summary>
        /// Builds a table from the grid columns and the visible rows and writes it to the given
        /// path. The `using` declaration keeps the table alive until after the awaited save
        /// finishes.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
        {
            if (dataGrid is null)
                throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));

            using System.Data.DataTable dataTable = dataGrid.ToDataTable(RepositorioVisivel);

            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }
    }
}
