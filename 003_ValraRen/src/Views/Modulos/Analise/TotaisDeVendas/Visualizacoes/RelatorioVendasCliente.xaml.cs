/*
 * Shows per-client sales totals from a virtual database in a data grid, with a bar of column
 * totals and per-column visibility flags for the view to bind to. When the control loads,
 * AtualizaAsync builds the full client list on a worker thread while a Progress<double> reports
 * back into Progresso. It then copies that list to the visible list and recomputes the totals;
 * only after that are column visibility and the saved panel preference applied. Busca narrows the
 * visible list and recomputes the totals from it, and the grid's selection becomes client filters
 * published through FiltrosSelecionadosAlterados. The full list and the visible list are the
 * shared state, and CarregaTotais compares their sizes to decide whether a filter is in effect.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;
/// <summary>
/// Lógica interna para RelatorioVendasCliente.xaml
/// </summary>
public partial class RelatorioVendasCliente : IRelatorioVendas, INotifyPropertyChanged
{
    /// <summary>
    /// Source of every figure here: the flags that decide which measures exist, the descriptions
    /// used as column titles, the product and representative lists and the selected date range.
    /// </summary>
    private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
    /// <summary>
    /// Full result of the last AtualizaAsync; it stays null until the first load finishes, which
    /// PossuiResultado reads as still having results. Busca always filters from this list, never
    /// from the visible one, so successive searches do not narrow each other.
    /// </summary>
    private List<RelatorioVendasClienteList> _repositorio;
    /// <summary>
    /// Created in the constructor on the thread that builds the control, so its ProgressChanged
    /// callbacks are posted back to that thread even though RelatorioVendasClienteList.Lista
    /// reports from the worker thread.
    /// </summary>
    private readonly Progress<double> _progresso;

    /// <summary>
    /// Rows that the grid and the totals work from: a copy of the full list after a load, or the
    /// search result after Busca.
    /// </summary>
    private List<RelatorioVendasClienteList> _repositorioVisivel;
    private bool _carregando;
    private bool _dataGridVisivel;
    private double _progressoAtual;
    private DataGridClipboardCopyMode _tipoCopiaDatagrid;
    /// <summary>
    /// Client IDs of the rows selected in the grid, rebuilt on every selection change.
    /// </summary>
    private int[] _clientesSelecionados;
    /// <summary>
    /// One total per grid column, from here down to the Observacoes field; CarregaTotais fills them
    /// and the header bar binds to them. Totals of measures the database lacks keep their previous
    /// value, null on the first load, because their blocks in CarregaTotais are skipped.
    /// </summary>
    private ColunaTotal _colunaClientesHeader;
    private ColunaTotal _colunaValorHeader;
    private ColunaTotal _colunaValorPercentualHeader;
    private ColunaTotal _colunaRentabilidadeHeader;
    private ColunaTotal _colunaRentabilidadePercentualHeader;
    private ColunaTotal _colunaQuantidadeHeader;
    private ColunaTotal _colunaQuantidadePercentualHeader;
    private ColunaTotal _colunaQuilosHeader;
    private ColunaTotal _colunaQuilosPercentualHeader;
    private ColunaTotal _colunaLitrosHeader;
    private ColunaTotal _colunaLitrosPercentualHeader;
    private ColunaTotal _colunaMetrosHeader;
    private ColunaTotal _colunaMetrosPercentualHeader;
    private ColunaTotal _colunaValor1Header;
    private ColunaTotal _colunaValor1PercentualHeader;
    private ColunaTotal _colunaValor2Header;
    private ColunaTotal _colunaValor2PercentualHeader;
    private ColunaTotal _colunaValor3Header;
    private ColunaTotal _colunaValor3PercentualHeader;
    private ColunaTotal _colunaValor4Header;
    private ColunaTotal _colunaValor4PercentualHeader;
    private ColunaTotal _colunaValor5Header;
    private ColunaTotal _colunaValor5PercentualHeader;
    private ColunaTotal _colunaPedidosHeader;
    private ColunaTotal _colunaPedidosPercentualHeader;
    private ColunaTotal _colunaProdutoHeader;
    private ColunaTotal _colunaMargemHeader;
    private ColunaTotal _colunaTicketMedioHeader;
    private ColunaTotal _colunaDiasEntrePedidosHeader;
    private ColunaTotal _colunaValorPorMesHeader;
    private ColunaTotal _colunaTempoDeVidaHeader;
    private ColunaTotal _colunaDataUltimaVendaHeader;
    private ColunaTotal _colunaValorUltimaVendaHeader;
    private ColunaTotal _colunaRepresentantesHeader;
    private ColunaTotal _colunaUltimoRepresentanteHeader;
    private ColunaTotal _colunaCnpjHeader;
    private ColunaTotal _colunaEnderecoHeader;
    private ColunaTotal _colunaBairroHeader;
    private ColunaTotal _colunaCidadeHeader;
    private ColunaTotal _colunaEstadoHeader;
    private ColunaTotal _colunaCEPHeader;
    private ColunaTotal _colunaTelefoneHeader;
    private ColunaTotal _colunaEmailHeader;
    private ColunaTotal _colunaCampo1Header;
    private ColunaTotal _colunaCampo2Header;
    private ColunaTotal _colunaCampo3Header;
    private ColunaTotal _colunaCampo4Header;
    private ColunaTotal _colunaCampo5Header;
    private ColunaTotal _colunaObservacoesHeader;

    /// <summary>
    /// Raised from dataGrid_SelectionChanged with one Cliente filter per selected row, or an empty
    /// list when nothing is selected.
    /// </summary>
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
    /// <summary>
    /// Raised at the end of each AtualizaAsync, after the full list, the visible list and the
    /// totals have been rebuilt.
    /// </summary>
    public event EventHandler DadosAtualizados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

    #region Propriedades

    #region Main Grid

    /// <summary>
    /// Wraps a dependency property; the equality check avoids a needless SetValue, though WPF
    /// bindings and styles write through SetValue directly and never pass through this setter.
    /// </summary>
    public bool PainelVisivel
    {
        get => (bool)GetValue(PainelVisivelProperty);
        set
        {
            if (PainelVisivel == value)
                return;

            SetValue(PainelVisivelProperty, value);
        }
    }

    /// <summary>
    /// Registered with only a change callback, so the default is false, the default of bool, and
    /// the panel starts hidden until CarregaPreferencias runs.
    /// </summary>
    public static readonly DependencyProperty PainelVisivelProperty =
        DependencyProperty.Register("PainelVisivel", typeof(bool), typeof(RelatorioVendasCliente), new PropertyMetadata(OnPainelVisivelAlterado));

    /// <summary>
    /// Copies each change of PainelVisivel into the preference field that CarregaPreferencias
    /// reads. WPF calls this only when the effective value actually changes, so setting the same
    /// value twice writes nothing.
    /// </summary>
    private static void OnPainelVisivelAlterado(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        // The callback is static and shared by every instance, so the sender has to be cast back
        // to reach this control's value.
        if (dependencyObject is not RelatorioVendasCliente dash)
            return;

        var preferencias = Preferencias.GetPreferencias();
        preferencias.Desempenho_RelatorioDeVendas_ExibePainelDetalhes = dash.PainelVisivel;
    }

    /// <summary>
    /// Setters compare with Equals, which for lists is reference equality, so any new list counts
    /// as a change even if its rows are identical. The setters raise nothing themselves;
    /// notifications come from the PropertyChanged weaver whose AlsoNotifyFor attribute this file
    /// uses.
    /// </summary>
    public List<RelatorioVendasClienteList> RepositorioVisivel
    {
        get => _repositorioVisivel;
        set
        {
            if (Equals(_repositorioVisivel, value))
                return;

            _repositorioVisivel = value;
        }
    }

    /// <summary>
    /// True only while AtualizaAsync is building the list.
    /// </summary>
    public bool Carregando
    {
        get => _carregando;
        set
        {
            if (_carregando == value)
                return;

            _carregando = value;
        }
    }

    /// <summary>
    /// Set once, after the first successful load and column setup in UserControl_Loaded; it stays
    /// false if loading throws.
    /// </summary>
    public bool DataGridVisivel
    {
        get => _dataGridVisivel;
        set
        {
            if (_dataGridVisivel == value)
                return;

            _dataGridVisivel = value;
        }
    }

    /// <summary>
    /// Fed by _progresso_ProgressChanged; AtualizaAsync resets it to 0 before each load.
    /// </summary>
    public double Progresso
    {
        get => _progressoAtual;
        set
        {
            if (_progressoAtual == value)
                return;

            _progressoAtual = value;
        }
    }

    /// <summary>
    /// Decided once, in the constructor, by Permissoes.
    /// </summary>
    public DataGridClipboardCopyMode TipoCopiaDatagrid
    {
        get => _tipoCopiaDatagrid;
        set
        {
            if (_tipoCopiaDatagrid == value)
                return;

            _tipoCopiaDatagrid = value;
        }
    }

    /// <summary>
    /// Read-only access to the database passed to the constructor.
    /// </summary>
    public VirtualDatabase.DataModel.Database VirtualDatabase => _virtualDatabase;

    /// <summary>
    /// Compared by reference as well, so every selection change stores a new array.
    /// </summary>
    public int[] ClientesSelecionados
    {
        get => _clientesSelecionados;
        set
        {
            if (Equals(_clientesSelecionados, value))
                return;

            _clientesSelecionados = value;
        }
    }

    #endregion

    #region Barra de totais

    /// <summary>
    /// Every total property down to ColunaObservacoesHeader follows this pattern. CarregaTotais
    /// always builds new ColunaTotal objects, so each recomputation replaces the stored total
    /// unless ColunaTotal defines value equality.
    /// </summary>
    public ColunaTotal ColunaClientesHeader { get => _colunaClientesHeader; set
        {
            if (Equals(_colunaClientesHeader, value))
                return;

            _colunaClientesHeader = value;
        }
    }
    /// <summary>
    /// Assigned only when the database has Valor.
    /// </summary>
    public ColunaTotal ColunaValorHeader { get => _colunaValorHeader; set
        {
            if (Equals(_colunaValorHeader, value))
                return;

            _colunaValorHeader = value;
        }
    }
    /// <summary>
    /// Shows 100% when no filter is in effect; otherwise it shows the sum of the visible rows'
    /// shares.
    /// </summary>
    public ColunaTotal ColunaValorPercentualHeader { get => _colunaValorPercentualHeader; set
        {
            if (Equals(_colunaValorPercentualHeader, value))
                return;

            _colunaValorPercentualHeader = value;
        }
    }
    public ColunaTotal ColunaRentabilidadeHeader { get => _colunaRentabilidadeHeader; set
        {
            if (Equals(_colunaRentabilidadeHeader, value))
                return;

            _colunaRentabilidadeHeader = value;
        }
    }
    public ColunaTotal ColunaRentabilidadePercentualHeader { get => _colunaRentabilidadePercentualHeader; set
        {
            if (Equals(_colunaRentabilidadePercentualHeader, value))
                return;

            _colunaRentabilidadePercentualHeader = value;
        }
    }
    public ColunaTotal ColunaQuantidadeHeader { get => _colunaQuantidadeHeader; set
        {
            if (Equals(_colunaQuantidadeHeader, value))
                return;

            _colunaQuantidadeHeader = value;
        }
    }
    public ColunaTotal ColunaQuantidadePercentualHeader { get => _colunaQuantidadePercentualHeader; set
        {
            if (Equals(_colunaQuantidadePercentualHeader, value))
                return;

            _colunaQuantidadePercentualHeader = value;
        }
    }
    public ColunaTotal ColunaQuilosHeader { get => _colunaQuilosHeader; set
        {
            if (Equals(_colunaQuilosHeader, value))
                return;

            _colunaQuilosHeader = value;
        }
    }
    public ColunaTotal ColunaQuilosPercentualHeader { get => _colunaQuilosPercentualHeader; set
        {
            if (Equals(_colunaQuilosPercentualHeader, value))
                return;

            _colunaQuilosPercentualHeader = value;
        }
    }
    public ColunaTotal ColunaLitrosHeader { get => _colunaLitrosHeader; set
        {
            if (Equals(_colunaLitrosHeader, value))
                return;

            _colunaLitrosHeader = value;
        }
    }
    public ColunaTotal ColunaLitrosPercentualHeader { get => _colunaLitrosPercentualHeader; set
        {
            if (Equals(_colunaLitrosPercentualHeader, value))
                return;

            _colunaLitrosPercentualHeader = value;
        }
    }
    public ColunaTotal ColunaMetrosHeader { get => _colunaMetrosHeader; set
        {
            if (Equals(_colunaMetrosHeader, value))
                return;

            _colunaMetrosHeader = value;
        }
    }
    public ColunaTotal ColunaMetrosPercentualHeader { get => _colunaMetrosPercentualHeader; set
        {
            if (Equals(_colunaMetrosPercentualHeader, value))
                return;

            _colunaMetrosPercentualHeader = value;
        }
    }
    public ColunaTotal ColunaValor1Header { get => _colunaValor1Header; set
        {
            if (Equals(_colunaValor1Header, value))
                return;

            _colunaValor1Header = value;
        }
    }
    public ColunaTotal ColunaValor1PercentualHeader { get => _colunaValor1PercentualHeader; set
        {
            if (Equals(_colunaValor1PercentualHeader, value))
                return;

            _colunaValor1PercentualHeader = value;
        }
    }
    public ColunaTotal ColunaValor2Header { get => _colunaValor2Header; set
        {
            if (Equals(_colunaValor2Header, value))
                return;

            _colunaValor2Header = value;
        }
    }
    public ColunaTotal ColunaValor2PercentualHeader { get => _colunaValor2PercentualHeader; set
        {
            if (Equals(_colunaValor2PercentualHeader, value))
                return;

            _colunaValor2PercentualHeader = value;
        }
    }
    public ColunaTotal ColunaValor3Header { get => _colunaValor3Header; set
        {
            if (Equals(_colunaValor3Header, value))
                return;

            _colunaValor3Header = value;
        }
    }
    public ColunaTotal ColunaValor3PercentualHeader { get => _colunaValor3PercentualHeader; set
        {
            if (Equals(_colunaValor3PercentualHeader, value))
                return;

            _colunaValor3PercentualHeader = value;
        }
    }
    public ColunaTotal ColunaValor4Header { get => _colunaValor4Header; set
        {
            if (Equals(_colunaValor4Header, value))
                return;

            _colunaValor4Header = value;
        }
    }
    public ColunaTotal ColunaValor4PercentualHeader { get => _colunaValor4PercentualHeader; set
        {
            if (Equals(_colunaValor4PercentualHeader, value))
                return;

            _colunaValor4PercentualHeader = value;
        }
    }
    public ColunaTotal ColunaValor5Header { get => _colunaValor5Header; set
        {
            if (Equals(_colunaValor5Header, value))
                return;

            _colunaValor5Header = value;
        }
    }
    public ColunaTotal ColunaValor5PercentualHeader { get => _colunaValor5PercentualHeader; set
        {
            if (Equals(_colunaValor5PercentualHeader, value))
                return;

            _colunaValor5PercentualHeader = value;
        }
    }
    public ColunaTotal ColunaPedidosHeader { get => _colunaPedidosHeader; set
        {
            if (Equals(_colunaPedidosHeader, value))
                return;

            _colunaPedidosHeader = value;
        }
    }
    public ColunaTotal ColunaPedidosPercentualHeader { get => _colunaPedidosPercentualHeader; set
        {
            if (Equals(_colunaPedidosPercentualHeader, value))
                return;

            _colunaPedidosPercentualHeader = value;
        }
    }
    /// <summary>
    /// Holds the product count of the whole database, or "-" while a filter is in effect.
    /// </summary>
    public ColunaTotal ColunaProdutoHeader { get => _colunaProdutoHeader; set
        {
            if (Equals(_colunaProdutoHeader, value))
                return;

            _colunaProdutoHeader = value;
        }
    }
    /// <summary>
    /// Profit over value of the visible rows, built only when the database has Valor.
    /// </summary>
    public ColunaTotal ColunaMargemHeader { get => _colunaMargemHeader; set
        {
            if (Equals(_colunaMargemHeader, value))
                return;

            _colunaMargemHeader = value;
        }
    }
    public ColunaTotal ColunaTicketMedioHeader { get => _colunaTicketMedioHeader; set
        {
            if (Equals(_colunaTicketMedioHeader, value))
                return;

            _colunaTicketMedioHeader = value;
        }
    }
    public ColunaTotal ColunaDiasEntrePedidosHeader { get => _colunaDiasEntrePedidosHeader; set
        {
            if (Equals(_colunaDiasEntrePedidosHeader, value))
                return;

            _colunaDiasEntrePedidosHeader = value;
        }
    }
    public ColunaTotal ColunaValorPorMesHeader { get => _colunaValorPorMesHeader; set
        {
            if (Equals(_colunaValorPorMesHeader, value))
                return;

            _colunaValorPorMesHeader = value;
        }
    }
    public ColunaTotal ColunaTempoDeVidaHeader { get => _colunaTempoDeVidaHeader; set
        {
            if (Equals(_colunaTempoDeVidaHeader, value))
                return;

            _colunaTempoDeVidaHeader = value;
        }
    }
    public ColunaTotal ColunaDataUltimaVendaHeader { get => _colunaDataUltimaVendaHeader; set
        {
            if (Equals(_colunaDataUltimaVendaHeader, value))
                return;

            _colunaDataUltimaVendaHeader = value;
        }
    }
    public ColunaTotal ColunaValorUltimaVendaHeader { get => _colunaValorUltimaVendaHeader; set
        {
            if (Equals(_colunaValorUltimaVendaHeader, value))
                return;

            _colunaValorUltimaVendaHeader = value;
        }
    }
    /// <summary>
    /// Counts every representative in the database, not only those of the visible clients.
    /// </summary>
    public ColunaTotal ColunaRepresentantesHeader { get => _colunaRepresentantesHeader; set
        {
            if (Equals(_colunaRepresentantesHeader, value))
                return;

            _colunaRepresentantesHeader = value;
        }
    }
    public ColunaTotal ColunaUltimoRepresentanteHeader { get => _colunaUltimoRepresentanteHeader; set
        {
            if (Equals(_colunaUltimoRepresentanteHeader, value))
                return;

            _colunaUltimoRepresentanteHeader = value;
        }
    }
    public ColunaTotal ColunaCnpjHeader { get => _colunaCnpjHeader; set
        {
            if (Equals(_colunaCnpjHeader, value))
                return;

            _colunaCnpjHeader = value;
        }
    }
    public ColunaTotal ColunaEnderecoHeader { get => _colunaEnderecoHeader; set
        {
            if (Equals(_colunaEnderecoHeader, value))
                return;

            _colunaEnderecoHeader = value;
        }
    }
    public ColunaTotal ColunaBairroHeader { get => _colunaBairroHeader; set
        {
            if (Equals(_colunaBairroHeader, value))
                return;

            _colunaBairroHeader = value;
        }
    }
    public ColunaTotal ColunaCidadeHeader { get => _colunaCidadeHeader; set
        {
            if (Equals(_colunaCidadeHeader, value))
                return;

            _colunaCidadeHeader = value;
        }
    }
    public ColunaTotal ColunaEstadoHeader { get => _colunaEstadoHeader; set
        {
            if (Equals(_colunaEstadoHeader, value))
                return;

            _colunaEstadoHeader = value;
        }
    }
    public ColunaTotal ColunaCEPHeader { get => _colunaCEPHeader; set
        {
            if (Equals(_colunaCEPHeader, value))
                return;

            _colunaCEPHeader = value;
        }
    }
    public ColunaTotal ColunaTelefoneHeader { get => _colunaTelefoneHeader; set
        {
            if (Equals(_colunaTelefoneHeader, value))
                return;

            _colunaTelefoneHeader = value;
        }
    }
    public ColunaTotal ColunaEmailHeader { get => _colunaEmailHeader; set
        {
            if (Equals(_colunaEmailHeader, value))
                return;

            _colunaEmailHeader = value;
        }
    }
    /// <summary>
    /// The five extra-field totals are null when the field's type is inactive in the database.
    /// </summary>
    public ColunaTotal ColunaCampo1Header { get => _colunaCampo1Header; set
        {
            if (Equals(_colunaCampo1Header, value))
                return;

            _colunaCampo1Header = value;
        }
    }
    public ColunaTotal ColunaCampo2Header { get => _colunaCampo2Header; set
        {
            if (Equals(_colunaCampo2Header, value))
                return;

            _colunaCampo2Header = value;
        }
    }
    public ColunaTotal ColunaCampo3Header { get => _colunaCampo3Header; set
        {
            if (Equals(_colunaCampo3Header, value))
                return;

            _colunaCampo3Header = value;
        }
    }
    public ColunaTotal ColunaCampo4Header { get => _colunaCampo4Header; set
        {
            if (Equals(_colunaCampo4Header, value))
                return;

            _colunaCampo4Header = value;
        }
    }
    public ColunaTotal ColunaCampo5Header { get => _colunaCampo5Header; set
        {
            if (Equals(_colunaCampo5Header, value))
                return;

            _colunaCampo5Header = value;
        }
    }
    public ColunaTotal ColunaObservacoesHeader { get => _colunaObservacoesHeader; set
        {
            if (Equals(_colunaObservacoesHeader, value))
                return;

            _colunaObservacoesHeader = value;
        }
    }

    #endregion

    #region Ordem e visibilidade das colunas

    /// <summary>
    /// Most columns start visible. Margem, TicketMedio and ValorPorMes start hidden, and every
    /// percent column starts hidden because ExibeColunasPercentual starts false.
    /// VisibilidadeColunas later overwrites the measure flags; the clients column is never changed
    /// here.
    /// </summary>
    private bool _colunaClientesVisivel = true;
    public bool ColunaClientesVisivel
    {
        get { return _colunaClientesVisivel; }
        set
        {
            if (_colunaClientesVisivel == value)
                return;

            _colunaClientesVisivel = value;
        }
    }

    /// <summary>
    /// Changing this flag also notifies the two properties derived from it, so their bound columns
    /// re-evaluate their visibility.
    /// </summary>
    private bool _colunaValorVisivel = true;
    [AlsoNotifyFor(
        nameof(ColunaValorPercentualVisivel),
        nameof(ColunaValorUltimaVendaVisivel))]
    public bool ColunaValorVisivel
    {
        get { return _colunaValorVisivel; }
        set
        {
            if (_colunaValorVisivel == value)
                return;

            _colunaValorVisivel = value;
        }
    }

    /// <summary>
    /// A percent column needs both its measure and the global percent switch: with Valor present
    /// and the switch off, it stays hidden.
    /// </summary>
    public bool ColunaValorPercentualVisivel => ColunaValorVisivel && ExibeColunasPercentual;

    private bool _colunaRentabilidadeVisivel = true;
    [AlsoNotifyFor(nameof(ColunaRentabilidadePercentualVisivel))]
    public bool ColunaRentabilidadeVisivel
    {
        get { return _colunaRentabilidadeVisivel; }
        set
        {
            if (_colunaRentabilidadeVisivel == value)
                return;

            _colunaRentabilidadeVisivel = value;
        }
    }

    public bool ColunaRentabilidadePercentualVisivel => ColunaRentabilidadeVisivel && ExibeColunasPercentual;

    private bool _colunaQuantidadeVisivel = true;
    [AlsoNotifyFor(nameof(ColunaQuantidadePercentualVisivel))]
    public bool ColunaQuantidadeVisivel
    {
        get { return _colunaQuantidadeVisivel; }
        set
        {
            if (_colunaQuantidadeVisivel == value)
                return;

            _colunaQuantidadeVisivel = value;
        }
    }

    public bool ColunaQuantidadePercentualVisivel => ColunaQuantidadeVisivel && ExibeColunasPercentual;

    private bool _colunaQuilosVisivel = true;
    [AlsoNotifyFor(nameof(ColunaQuilosPercentualVisivel))]
    public bool ColunaQuilosVisivel
    {
        get { return _colunaQuilosVisivel; }
        set
        {
            if (_colunaQuilosVisivel == value)
                return;

            _colunaQuilosVisivel = value;
        }
    }

    public bool ColunaQuilosPercentualVisivel => ColunaQuilosVisivel && ExibeColunasPercentual;

    private bool _colunaLitrosVisivel = true;
    [AlsoNotifyFor(nameof(ColunaLitrosPercentualVisivel))]
    public bool ColunaLitrosVisivel
    {
        get { return _colunaLitrosVisivel; }
        set
        {
            if (_colunaLitrosVisivel == value)
                return;

            _colunaLitrosVisivel = value;
        }
    }

    public bool ColunaLitrosPercentualVisivel => ColunaLitrosVisivel && ExibeColunasPercentual;

    private bool _colunaMetrosVisivel = true;
    [AlsoNotifyFor(nameof(ColunaMetrosPercentualVisivel))]
    public bool ColunaMetrosVisivel
    {
        get { return _colunaMetrosVisivel; }
        set
        {
            if (_colunaMetrosVisivel == value)
                return;

            _colunaMetrosVisivel = value;
        }
    }

    public bool ColunaMetrosPercentualVisivel => ColunaMetrosVisivel && ExibeColunasPercentual;

    private bool _colunaValor1Visivel = true;
    [AlsoNotifyFor(nameof(ColunaValor1PercentualVisivel))]
    public bool ColunaValor1Visivel
    {
        get { return _colunaValor1Visivel; }
        set
        {
            if (_colunaValor1Visivel == value)
                return;

            _colunaValor1Visivel = value;
        }
    }

    public bool ColunaValor1PercentualVisivel => ColunaValor1Visivel && ExibeColunasPercentual;

    private bool _colunaValor2Visivel = true;
    [AlsoNotifyFor(nameof(ColunaValor2PercentualVisivel))]
    public bool ColunaValor2Visivel
    {
        get { return _colunaValor2Visivel; }
        set
        {
            if (_colunaValor2Visivel == value)
                return;

            _colunaValor2Visivel = value;
        }
    }

    public bool ColunaValor2PercentualVisivel => ColunaValor2Visivel && ExibeColunasPercentual;

    private bool _colunaValor3Visivel = true;
    [AlsoNotifyFor(nameof(ColunaValor3PercentualVisivel))]
    public bool ColunaValor3Visivel
    {
        get { return _colunaValor3Visivel; }
        set
        {
            if (_colunaValor3Visivel == value)
                return;

            _colunaValor3Visivel = value;
        }
    }

    public bool ColunaValor3PercentualVisivel => ColunaValor3Visivel && ExibeColunasPercentual;

    private bool _colunaValor4Visivel = true;
    [AlsoNotifyFor(nameof(ColunaValor4PercentualVisivel))]
    public bool ColunaValor4Visivel
    {
        get { return _colunaValor4Visivel; }
        set
        {
            if (_colunaValor4Visivel == value)
                return;

            _colunaValor4Visivel = value;
        }
    }

    public bool ColunaValor4PercentualVisivel => ColunaValor4Visivel && ExibeColunasPercentual;

    private bool _colunaValor5Visivel = true;
    [AlsoNotifyFor(nameof(ColunaValor5PercentualVisivel))]
    public bool ColunaValor5Visivel
    {
        get { return _colunaValor5Visivel; }
        set
        {
            if (_colunaValor5Visivel == value)
                return;

            _colunaValor5Visivel = value;
        }
    }

    public bool ColunaValor5PercentualVisivel => ColunaValor5Visivel && ExibeColunasPercentual;

    /// <summary>
    /// Pedidos has no flag of its own, so its percent column follows the switch alone.
    /// </summary>
    public bool ColunaPedidosPercentualVisivel => ExibeColunasPercentual;

    /// <summary>
    /// Starts false; VisibilidadeColunas shows it only when the database has both Valor and
    /// Rentabilidade, the two inputs of the margin.
    /// </summary>
    private bool _colunaMargemVisivel;
    public bool ColunaMargemVisivel
    {
        get { return _colunaMargemVisivel; }
        set
        {
            if (_colunaMargemVisivel == value)
                return;

            _colunaMargemVisivel = value;
        }
    }

    private bool _colunaTicketMedioVisivel;
    public bool ColunaTicketMedioVisivel
    {
        get { return _colunaTicketMedioVisivel; }
        set
        {
            if (_colunaTicketMedioVisivel == value)
                return;

            _colunaTicketMedioVisivel = value;
        }
    }

    /// <summary>
    /// Starts visible, and VisibilidadeColunas does not touch it.
    /// </summary>
    private bool _colunaDiasEntrePedidosVisivel = true;
    public bool ColunaDiasEntrePedidosVisivel
    {
        get { return _colunaDiasEntrePedidosVisivel; }
        set
        {
            if (_colunaDiasEntrePedidosVisivel == value)
                return;

            _colunaDiasEntrePedidosVisivel = value;
        }
    }

    private bool _colunaValorPorMesVisivel;
    public bool ColunaValorPorMesVisivel
    {
        get { return _colunaValorPorMesVisivel; }
        set
        {
            if (_colunaValorPorMesVisivel == value)
                return;

            _colunaValorPorMesVisivel = value;
        }
    }

    /// <summary>
    /// Has no flag of its own; it is listed in ColunaValorVisivel's AlsoNotifyFor, so it refreshes
    /// together with that flag.
    /// </summary>
    public bool ColunaValorUltimaVendaVisivel => ColunaValorVisivel;

    /// <summary>
    /// CNPJ through Email and Observacoes start visible, and VisibilidadeColunas leaves them as
    /// they are.
    /// </summary>
    private bool _colunaCnpjVisivel = true;
    public bool ColunaCnpjVisivel
    {
        get { return _colunaCnpjVisivel; }
        set
        {
            if (_colunaCnpjVisivel == value)
                return;

            _colunaCnpjVisivel = value;
        }
    }

    private bool _colunaEnderecoVisivel = true;
    public bool ColunaEnderecoVisivel
    {
        get { return _colunaEnderecoVisivel; }
        set
        {
            if (_colunaEnderecoVisivel == value)
                return;

            _colunaEnderecoVisivel = value;
        }
    }

    private bool _colunaBairroVisivel = true;
    public bool ColunaBairroVisivel
    {
        get { return _colunaBairroVisivel; }
        set
        {
            if (_colunaBairroVisivel == value)
                return;

            _colunaBairroVisivel = value;
        }
    }

    private bool _colunaCidadeVisivel = true;
    public bool ColunaCidadeVisivel
    {
        get { return _colunaCidadeVisivel; }
        set
        {
            if (_colunaCidadeVisivel == value)
                return;

            _colunaCidadeVisivel = value;
        }
    }

    private bool _colunaEstadoVisivel = true;
    public bool ColunaEstadoVisivel
    {
        get { return _colunaEstadoVisivel; }
        set
        {
            if (_colunaEstadoVisivel == value)
                return;

            _colunaEstadoVisivel = value;
        }
    }

    private bool _colunaCEPVisivel = true;
    public bool ColunaCEPVisivel
    {
        get { return _colunaCEPVisivel; }
        set
        {
            if (_colunaCEPVisivel == value)
                return;

            _colunaCEPVisivel = value;
        }
    }

    private bool _colunaTelefoneVisivel = true;
    public bool ColunaTelefoneVisivel
    {
        get { return _colunaTelefoneVisivel; }
        set
        {
            if (_colunaTelefoneVisivel == value)
                return;

            _colunaTelefoneVisivel = value;
        }
    }

    private bool _colunaEmailVisivel = true;
    public bool ColunaEmailVisivel
    {
        get { return _colunaEmailVisivel; }
        set
        {
            if (_colunaEmailVisivel == value)
                return;

            _colunaEmailVisivel = value;
        }
    }

    /// <summary>
    /// The Campo1 to Campo5 flags start visible, and VisibilidadeColunas resets them from
    /// TipoEstaAtivo after the first load.
    /// </summary>
    private bool _colunaCampo1Visivel = true;
    public bool ColunaCampo1Visivel
    {
        get { return _colunaCampo1Visivel; }
        set
        {
            if (_colunaCampo1Visivel == value)
                return;

            _colunaCampo1Visivel = value;
        }
    }

    private bool _colunaCampo2Visivel = true;
    public bool ColunaCampo2Visivel
    {
        get { return _colunaCampo2Visivel; }
        set
        {
            if (_colunaCampo2Visivel == value)
                return;

            _colunaCampo2Visivel = value;
        }
    }

    private bool _colunaCampo3Visivel = true;
    public bool ColunaCampo3Visivel
    {
        get { return _colunaCampo3Visivel; }
        set
        {
            if (_colunaCampo3Visivel == value)
                return;

            _colunaCampo3Visivel = value;
        }
    }

    private bool _colunaCampo4Visivel = true;
    public bool ColunaCampo4Visivel
    {
        get { return _colunaCampo4Visivel; }
        set
        {
            if (_colunaCampo4Visivel == value)
                return;

            _colunaCampo4Visivel = value;
        }
    }

    private bool _colunaCampo5Visivel = true;
    public bool ColunaCampo5Visivel
    {
        get { return _colunaCampo5Visivel; }
        set
        {
            if (_colunaCampo5Visivel == value)
                return;

            _colunaCampo5Visivel = value;
        }
    }

    private bool _colunaObservacoesVisivel = true;
    public bool ColunaObservacoesVisivel
    {
        get { return _colunaObservacoesVisivel; }
        set
        {
            if (_colunaObservacoesVisivel == value)
                return;

            _colunaObservacoesVisivel = value;
        }
    }

    /// <summary>
    /// Single switch for all percent columns. Its AlsoNotifyFor lists every derived percent
    /// property, so a new percent column must be named there as well or its visibility will not
    /// refresh.
    /// </summary>
    private bool _exibeColunasPercentual;
    [AlsoNotifyFor(
        nameof(ColunaValorPercentualVisivel),
        nameof(ColunaRentabilidadePercentualVisivel),
        nameof(ColunaQuantidadePercentualVisivel),
        nameof(ColunaQuilosPercentualVisivel),
        nameof(ColunaLitrosPercentualVisivel),
        nameof(ColunaMetrosPercentualVisivel),
        nameof(ColunaValor1PercentualVisivel),
        nameof(ColunaValor2PercentualVisivel),
        nameof(ColunaValor3PercentualVisivel),
        nameof(ColunaValor4PercentualVisivel),
        nameof(ColunaValor5PercentualVisivel),
        nameof(ColunaPedidosPercentualVisivel))]
    public bool ExibeColunasPercentual
    {
        get { return _exibeColunasPercentual; }
        set {
            if (_exibeColunasPercentual == value)
                return;

            _exibeColunasPercentual = value;
        }
    }

    #endregion

    #region Propriedades

    /// <summary>
    /// Identifies this report to its host through IRelatorioVendas: module and display name.
    /// </summary>
    public eModulo TipoModulo => eModulo.DashboardVendas;

    public string Nome => "Vendas de clientes";

    /// <summary>
    /// Filter type Cliente, the same type dataGrid_SelectionChanged uses for the filters it
    /// publishes; only this class can change it.
    /// </summary>
    private Cyreren.Services.Model.eTipo _tipoFiltro = Cyreren.Services.Model.eTipo.Cliente;

    public Cyreren.Services.Model.eTipo TipoFiltro
    {
        get => _tipoFiltro;
        private set
        {
            if (_tipoFiltro == value)
                return;

            _tipoFiltro = value;
        }
    }

    /// <summary>
    /// Search and the side panel are always offered by this report.
    /// </summary>
    public bool PermiteBusca => true;

    public bool PossuiPainel => true;

    /// <summary>
    /// True before the first load, while the list is null, and whenever the last load returned at
    /// least one client; false only for an empty loaded result. It tests the full list, so a search
    /// with no matches still reports results.
    /// </summary>
    public bool PossuiResultado => _repositorio == null || _repositorio.Any();

    #endregion

    #endregion

    #region Construtores

    /// <summary>
    /// Builds the XAML tree first, then stores the database and wires progress. Nothing is computed
    /// here; the data is first read in UserControl_Loaded.
    /// </summary>
    public RelatorioVendasCliente(VirtualDatabase.DataModel.Database database, bool permiteExportar)
    {
        InitializeComponent();

        _virtualDatabase = database;

        _progresso = new Progress<double>();
        // Subscribed before any load can start, so no progress report is missed.
        _progresso.ProgressChanged += _progresso_ProgressChanged;

        // Export permission is fixed at construction.
        Permissoes(permiteExportar);
    }

    /// <summary>
    /// Runs on the control's thread through Progress&lt;double&gt;, so assigning the bound property
    /// here needs no dispatching.
    /// </summary>
    private void _progresso_ProgressChanged(object sender, double e)
    {
        Progresso = e;
    }

    #endregion

    #region Funções

    /// <summary>
    /// Rebuilds every total of the header bar from RepositorioVisivel. Both lists are dereferenced
    /// without null checks, so a load must have finished first; AtualizaAsync and Busca each call
    /// this right after setting the visible list. Measure totals exist only for measures the
    /// database reports; text columns show distinct counts or "-".
    /// </summary>
    private void CarregaTotais()
    {
        var clientes = RepositorioVisivel;
        // A filter is detected only by size: a search that matches every client counts as
        // unfiltered, which shows 100% shares and the full product and representative counts.
        var possuiFiltro = RepositorioVisivel.Count != _repositorio.Count;
        var countClientes = clientes.Count;
        // Singular only for exactly one client; zero reads as "0 clientes".
        string textoDescricao = countClientes == 1 ? "cliente" : "clientes";

        // Declared outside the blocks because margin, ticket and monthly value reuse them. Without
        // Rentabilidade the total stays 0, which gives a 0 margin.
        decimal totalValor = default;
        decimal totalRentabilidade = default;

        ColunaClientesHeader = new ColunaTotal("Cliente", $"{countClientes.FormatAsNumeric()} {textoDescricao}");

        if (_virtualDatabase.PossuiValor)
        {
            totalValor = clientes.Sum(v => v.Valor);
            // Unfiltered, the share is fixed at 100% instead of summing row shares. Filtered, the
            // row shares add up: visible rows holding 0.5 and 0.3 of the value show 80%.
            var totalValorPercentual = possuiFiltro ? clientes.Sum(r => r.ValorPercentual) : 1f;

            ColunaValorHeader = new ColunaTotal(nameof(Colunas.Valor), totalValor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            ColunaValorPercentualHeader = new ColunaTotal("% Valor", totalValorPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiRentabilidade)
        {
            totalRentabilidade = clientes.Sum(v => v.Rentabilidade);
            var totalRentabilidadePercentual = possuiFiltro ? clientes.Sum(r => r.RentabilidadePercentual) : 1f;

            ColunaRentabilidadeHeader = new ColunaTotal(nameof(Colunas.Rentabilidade), totalRentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            ColunaRentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", totalRentabilidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        // Quantity is totalled whatever flags the database has, unlike the optional measures
        // around it.
        var totalQuantidade = clientes.Sum(v => v.Quantidade);
        var totalQuantidadePercentual = possuiFiltro ? clientes.Sum(r => r.QuantidadePercentual) : 1f;
        ColunaQuantidadeHeader = new ColunaTotal("Quantidade", totalQuantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
        ColunaQuantidadePercentualHeader = new ColunaTotal("% Quantidade", totalQuantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

        if (_virtualDatabase.PossuiLitros)
        {
            var totalLitros = clientes.Sum(v => v.Litros);
            // Unit column titles come from the database descriptions, and the percent title is "%
            // " plus that same text.
            var litrosDescricao = _virtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Litros);
            ColunaLitrosHeader = new ColunaTotal(litrosDescricao, totalLitros.FormatAsNumericWithDecimalPlaces(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            var totalLitrosPercentual = possuiFiltro ? clientes.Sum(r => r.LitrosPercentual) : 1f;
            ColunaLitrosPercentualHeader = new ColunaTotal("% " + litrosDescricao, totalLitrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiQuilos)
        {
            var totalQuilos = clientes.Sum(v => v.Quilos);
            var quilosDescricao = _virtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Quilos);
            ColunaQuilosHeader = new ColunaTotal(quilosDescricao, totalQuilos.FormatAsNumericWithDecimalPlaces(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            var totalQuilosPercentual = possuiFiltro ? clientes.Sum(r => r.QuilosPercentual) : 1f;
            ColunaQuilosPercentualHeader = new ColunaTotal("% " + quilosDescricao, totalQuilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiMetros)
        {
            var totalMetros = clientes.Sum(v => v.Metros);
            var metrosDescricao = _virtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Metros);
            ColunaMetrosHeader = new ColunaTotal(metrosDescricao, totalMetros.FormatAsNumericWithDecimalPlaces(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            var totalMetrosPercentual = possuiFiltro ? clientes.Sum(r => r.MetrosPercentual) : 1f;
            ColunaMetrosPercentualHeader = new ColunaTotal("% " + metrosDescricao, totalMetrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor1)
        {
            var totalValor1 = clientes.Sum(v => v.Valor1);
            var valor1Descricao = _virtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor1);
            // Valor1 to Valor5 totals are formatted as money, while litros, quilos and metros use
            // decimal places.
            ColunaValor1Header = new ColunaTotal(valor1Descricao, totalValor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var total1Percentual = possuiFiltro ? clientes.Sum(x => x.Valor1Percentual) : 1f;
            ColunaValor1PercentualHeader = new ColunaTotal("% " + valor1Descricao, total1Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor2)
        {
            var totalValor2 = clientes.Sum(v => v.Valor2);
            var valor2Descricao = _virtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor2);
            ColunaValor2Header = new ColunaTotal(valor2Descricao, totalValor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var total2Percentual = possuiFiltro ? clientes.Sum(x => x.Valor2Percentual) : 1f;
            ColunaValor2PercentualHeader = new ColunaTotal("% " + valor2Descricao, total2Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor3)
        {
            var totalValor3 = clientes.Sum(v => v.Valor3);
            var valor3Descricao = _virtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor3);
            ColunaValor3Header = new ColunaTotal(valor3Descricao, totalValor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var total3Percentual = possuiFiltro ? clientes.Sum(x => x.Valor3Percentual) : 1f;
            ColunaValor3PercentualHeader = new ColunaTotal("% " + valor3Descricao, total3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor4)
        {
            var totalValor4 = clientes.Sum(v => v.Valor4);
            var valor4Descricao = _virtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor4);
            ColunaValor4Header = new ColunaTotal(valor4Descricao, totalValor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var total4Percentual = possuiFiltro ? clientes.Sum(x => x.Valor4Percentual) : 1f;
            ColunaValor4PercentualHeader = new ColunaTotal("% " + valor4Descricao, total4Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor5)
        {
            var totalValor5 = clientes.Sum(v => v.Valor5);
            var valor5Descricao = _virtualDatabase.DescricaoTipoPlural(Cyreren.Services.Model.eTipo.Valor5);
            ColunaValor5Header = new ColunaTotal(valor5Descricao, totalValor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var total5Percentual = possuiFiltro ? clientes.Sum(x => x.Valor5Percentual) : 1f;
            ColunaValor5PercentualHeader = new ColunaTotal("% " + valor5Descricao, total5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        // Orders are totalled whatever the flags, and the total feeds the ticket below.
        var totalPedidos = clientes.Sum(r => r.Pedidos);
        var totalPedidosPercentual = possuiFiltro ? clientes.Sum(r => r.PedidosPercentual) : 1f;
        ColunaPedidosHeader = new ColunaTotal("Pedidos", totalPedidos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
        ColunaPedidosPercentualHeader = new ColunaTotal("% Pedidos", totalPedidosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        // Rebuilds the quantity totals with Colunas.Quantidade as the title; being the later
        // assignment, this pair is what the bar ends up showing.
        ColunaQuantidadeHeader = new ColunaTotal(nameof(Colunas.Quantidade), totalQuantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
        ColunaQuantidadePercentualHeader = new ColunaTotal("% Quantidade", totalQuantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

        if (_virtualDatabase.PossuiValor)
        {
            // Margin is profit over value: 250 of profit on 1000 sold gives 25%. A zero value
            // gives 0 instead of dividing by zero.
            var totalMargem = totalValor == 0 ? 0 : totalRentabilidade / totalValor;
            ColunaMargemHeader = new ColunaTotal("Margem", totalMargem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            // Ticket is value per order: 1000 over 40 orders gives 25. No orders gives 0.
            var totalTicketMedio = totalPedidos != 0 ? totalValor / totalPedidos : 0;
            ColunaTicketMedioHeader = new ColunaTotal("Ticket médio", totalTicketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
        }

        // Counts the products of the whole database, not those of the visible clients, so while
        // filtered it is replaced by "-".
        var totalProdutos = possuiFiltro ? "-" : _virtualDatabase.Produtos.Count().FormatAsNumeric();
        ColunaProdutoHeader = new ColunaTotal(nameof(Colunas.Produto) + "s", totalProdutos, eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

        if (_virtualDatabase.PossuiValor)
        {
            var totalMargem = totalValor == 0 ? 0 : totalRentabilidade / totalValor;
            ColunaMargemHeader = new ColunaTotal("Margem", totalMargem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            var totalTicketMedio = totalPedidos != 0 ? totalValor / totalPedidos : 0;
            ColunaTicketMedioHeader = new ColunaTotal("Ticket médio", totalTicketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
        }

        if (!possuiFiltro)
            CalculadoraKPI.FrequenciaCompraEmDias(_virtualDatabase);

        // Per-client figures such as the purchase interval, lifetime and last sale get a fixed "-"
        // in the bar instead of a sum.
        ColunaDiasEntrePedidosHeader = new ColunaTotal("Compra a cada quantos dias",
            "-",
            eEstiloTotalColuna.Numerico,
            eCorDestaque.KPI);

        if (_virtualDatabase.PossuiValor)
        {
            // Average per month of the visible value total over the database's selected date
            // range, computed by CalculadoraKPI.
            var totalValorPorMes = CalculadoraKPI.ValorMedioPorMes(Convert.ToDecimal(totalValor), _virtualDatabase.DataInicialSelecionada, _virtualDatabase.DataFinalSelecionada);
            ColunaValorPorMesHeader = new ColunaTotal("Valor médio por mês", totalValorPorMes.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
        }

        ColunaTempoDeVidaHeader = new ColunaTotal("Tempo de vida (em dias)",
            "-",
            eEstiloTotalColuna.Numerico,
            eCorDestaque.KPI);

        ColunaDataUltimaVendaHeader = new ColunaTotal("Última venda", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

        if (_virtualDatabase.PossuiValor)
        {
            ColunaValorUltimaVendaHeader = new ColunaTotal("Valor da última venda", "-", eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
        }

        // All representatives of the database; under a filter the count is 0 and only "-" is
        // shown.
        var totalRepresentantes = possuiFiltro ? 0 : _virtualDatabase.Representantes.Count();
        // First throws InvalidOperationException if the database has no Representante type, which
        // aborts the rest of the totals rebuild.
        var tipoRepresentante = _virtualDatabase.Tipos.First(x => x.TipoColuna == Cyreren.Services.Model.eTipo.Representante);
        // Title and unit come from the type's descriptions; the plural is used only for more than
        // one, so zero and one use the singular.
        ColunaRepresentantesHeader = new ColunaTotal(
            tipoRepresentante.DescricaoPlural,
            possuiFiltro ? "-" : $"{totalRepresentantes.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Representante, totalRepresentantes > 1).ToLower()}",
            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        // The grammatical gender of the representative's description picks "Último" or "Última"
        // for the title.
        var generoDaDescricao = tipoRepresentante.Genero == Cyreren.Services.Model.eGenero.Masculino ? "Último" : "Última";
        ColunaUltimoRepresentanteHeader = new ColunaTotal(generoDaDescricao + ' ' + tipoRepresentante.DescricaoSingular, "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        ColunaCnpjHeader = new ColunaTotal("CNPJ", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        ColunaEnderecoHeader = new ColunaTotal("Endereço", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        ColunaBairroHeader = new ColunaTotal("Bairro", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        // Cities are distinct by their state and name pair, so the same city name in two states
        // counts as 2.
        var totalCidades = clientes.Select(x => new { x.Estado, x.Cidade }).Distinct().Count();
        ColunaCidadeHeader = new ColunaTotal("Cidade", $"{totalCidades} {_virtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Cidade, totalCidades > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        // States are distinct by Estado alone; clients with no state, if any, add one more
        // distinct value.
        var totalEstados = clientes.Select(x => x.Estado).Distinct().Count();
        ColunaEstadoHeader = new ColunaTotal("Estado", $"{totalEstados} {_virtualDatabase.DescricaoTipo(Cyreren.Services.Model.eTipo.Estado, totalEstados > 1).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        ColunaCEPHeader = new ColunaTotal("CEP", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        ColunaTelefoneHeader = new ColunaTotal("Telefone", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        ColunaEmailHeader = new ColunaTotal("Email", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        ColunaObservacoesHeader = new ColunaTotal("Observações", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        // An extra field gets a total only when its type is active; inactive fields get null.
        ColunaCampo1Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo1, vm => vm.Campo1);
        ColunaCampo2Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo2, vm => vm.Campo2);
        ColunaCampo3Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo3, vm => vm.Campo3);
        ColunaCampo4Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo4, vm => vm.Campo4);
        ColunaCampo5Header = FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo.Campo5, vm => vm.Campo5);

        // Local function that counts the distinct values of one field among the visible rows.
        // Unlike the city and state counts, it uses the plural for any count other than 1, so zero
        // reads in the plural.
        ColunaTotal FormataColunaCampoAdicional(Cyreren.Services.Model.eTipo tipo, Func<RelatorioVendasClienteList, string> getValorFromVM)
        {

            // Returning null leaves the header empty; VisibilidadeColunas hides the same column
            // through the same TipoEstaAtivo test.
            if (!_virtualDatabase.TipoEstaAtivo(tipo))
                return null;

            var total = clientes.Select(getValorFromVM).Distinct().Count();
            var singular = _virtualDatabase.DescricaoTipoSingular(tipo);
            var plural = _virtualDatabase.DescricaoTipoPlural(tipo);
            return new ColunaTotal(singular, $"{total} {(total == 1 ? singular : plural).ToLower()}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        }
    }

    /// <summary>
    /// Maps the database's capabilities onto the column flags, and runs after the first load in
    /// UserControl_Loaded. Setting a measure flag also refreshes its percent column through
    /// AlsoNotifyFor.
    /// </summary>
    private void VisibilidadeColunas()
    {
        ColunaValorVisivel = _virtualDatabase.PossuiValor;
        ColunaRentabilidadeVisivel = _virtualDatabase.PossuiRentabilidade;
        // The margin column needs both of its inputs.
        ColunaMargemVisivel = _virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade;
        ColunaTicketMedioVisivel = _virtualDatabase.PossuiValor;
        ColunaValorPorMesVisivel = _virtualDatabase.PossuiValor;
        ColunaLitrosVisivel = _virtualDatabase.PossuiLitros;
        ColunaQuilosVisivel = _virtualDatabase.PossuiQuilos;
        ColunaMetrosVisivel = _virtualDatabase.PossuiMetros;
        ColunaValor1Visivel = _virtualDatabase.PossuiValor1;
        ColunaValor2Visivel = _virtualDatabase.PossuiValor2;
        ColunaValor3Visivel = _virtualDatabase.PossuiValor3;
        ColunaValor4Visivel = _virtualDatabase.PossuiValor4;
        ColunaValor5Visivel = _virtualDatabase.PossuiValor5;

        ColunaCampo1Visivel = _virtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo1);
        ColunaCampo2Visivel = _virtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo2);
        ColunaCampo3Visivel = _virtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo3);
        ColunaCampo4Visivel = _virtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo4);
        ColunaCampo5Visivel = _virtualDatabase.TipoEstaAtivo(Cyreren.Services.Model.eTipo.Campo5);
    }

    /// <summary>
    /// Event handler, hence async void. The try block covers the awaited load, so failures end in a
    /// log entry and a message box instead of escaping the handler. The order matters: totals exist
    /// before the columns are configured, and the grid appears only once every step has succeeded.
    /// </summary>
    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        Log.Information("[Total de venda por Cliente]: Iniciando...");

        try
        {
            await AtualizaAsync();
            // Until this runs, the measure columns keep the defaults set by their field
            // initializers.
            VisibilidadeColunas();
            CarregaPreferencias();
            DataGridVisivel = true;

            Log.Information("[Total de venda por Cliente]: Carregado com sucesso");
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Total de venda por Cliente]: Erro");
            MessageBox.Show("Não foi possível carregar o relatório de vendas por cliente", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
        }
        finally
        {
            // Logged whether the load succeeded or failed.
            Log.Information("[Total de venda por Cliente]: Concluído");
        }
    }

    /// <summary>
    /// With export permission, clipboard copies include column headers; without it, copying from
    /// the grid is disabled.
    /// </summary>
    private void Permissoes(bool permiteExportar)
    {
        TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
    }

    /// <summary>
    /// Restores the panel state from preferences; when the value changes, OnPainelVisivelAlterado
    /// writes the same value back.
    /// </summary>
    private void CarregaPreferencias()
    {
        PainelVisivel = Services.Preferencias.GetPreferencias().Desempenho_RelatorioDeVendas_ExibePainelDetalhes;
    }

    /// <summary>
    /// Publishes the grid's selection as filters for the host: each selected row becomes a Cliente
    /// filter with its ID and name.
    /// </summary>
    private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (sender is not DataGrid dataGrid)
            return;

        // The query is lazy and is enumerated twice below, once for the event and once for the ID
        // array, creating separate Filtro instances each time.
        var filtros = dataGrid.SelectedItems.Cast<RelatorioVendasClienteList>()
            .Select(item => new Cyreren.Services.Model.Filtro(Cyreren.Services.Model.eTipo.Cliente, item.ClienteID, item.Nome));

        FiltrosSelecionadosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros.ToList()));
        // Reads back the IDs each filter took from ClienteID.
        ClientesSelecionados = filtros.Select(filtro => filtro.Id!.Value).ToArray();
    }

    /// <summary>
    /// Search entry point for the host. A non-blank term selects every match, which through
    /// dataGrid_SelectionChanged publishes the matches as filters. A blank term restores all rows
    /// and clears the selection.
    /// </summary>
    public async void Busca(string termo)
    {
        // Always searches the full list, so clearing the term brings back every client.
        RepositorioVisivel = _repositorio.Busca(termo).ToList();
        CarregaTotais();

        if (!string.IsNullOrWhiteSpace(termo))
        {
            dataGrid.SelectAll();
        }
        else
        {
            dataGrid.UnselectAll();
        }
    }

    /// <summary>
    /// CSV comes from the grid through a helper extension, so it follows the grid's columns and
    /// rows.
    /// </summary>
    public string GetCSVContent() => dataGrid.GetCSVFromObject();

    /// <summary>
    /// Reloads everything from the database. The list is built on the thread pool, and progress
    /// arrives on the UI thread through _progresso. After the await, execution returns to the
    /// caller's context, so the bound properties and totals are updated there. Any search result is
    /// discarded: the visible list becomes a full copy.
    /// </summary>
    public async Task AtualizaAsync()
    {
        Progresso = 0;
        Carregando = true;
        // ToList runs inside the worker lambda, so the enumeration and its progress reports happen
        // off the UI thread.
        await Task.Run(() => _repositorio = RelatorioVendasClienteList.Lista(_virtualDatabase, _progresso).ToList());
        // A separate copy, so the visible list is never the same instance as the full list.
        RepositorioVisivel = _repositorio.ToList();
        CarregaTotais();
        // If the load throws, this line is not reached: Carregando stays true, DadosAtualizados is
        // not raised and the exception goes to the caller.
        Carregando = false;

        DadosAtualizados?.Invoke(this, EventArgs.Empty);
    }

    public void CopiarConteudoParaAreaDeTransferencia() => dataGrid.Copiar();

    /// <summary>
    /// Writes the visible rows, laid out as the grid's columns, to an Excel file at the given path.
    /// </summary>
    public async Task SaveExcelFile(string caminho)
    {
        if (dataGrid == null)
            throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));

        // The using declaration disposes the DataTable only after the awaited save has completed.
        using var dataTable = dataGrid.ToDataTable(RepositorioVisivel);
        await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
    }

    #endregion

    #region Eventos

    /// <summary>
    /// Relays tab requests from the client panel to the host, keeping the panel as the sender.
    /// </summary>
    private void PainelCliente_AdicionarAba(object sender, AdicionarAbaEventArgs e)
    {
        AdicionarAba?.Invoke(sender, e);
    }

    /// <summary>
    /// Hiding the panel also stores the hidden state in the preferences through
    /// OnPainelVisivelAlterado.
    /// </summary>
    private void PainelClienteControl_BotaoFecharClicado(object sender, EventArgs e)
    {
        PainelVisivel = false;
    }

    public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
    /// <summary>
    /// Required by INotifyPropertyChanged; no code here raises it directly.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged;

    #endregion
}
