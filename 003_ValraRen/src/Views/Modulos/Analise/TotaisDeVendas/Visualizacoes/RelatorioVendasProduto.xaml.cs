/*
 * Backs a WPF product sales report view. It loads product rows from the injected Database on a
 * background task, shows them in a data grid, and publishes every value the XAML binds to through
 * INotifyPropertyChanged. AtualizaAsync fills a full list and a visible copy. CarregaTotais then
 * turns the visible rows into ColunaTotal objects holding each column's title and total, and Busca
 * narrows the visible copy and reruns the same totals. The Visivel flags decide which columns
 * show, and the percentage flags are derived from a base flag plus ExibeColunasPercentual. Grid
 * selection becomes product filters for the host, and the visible rows can be copied, exported as
 * CSV or saved to an Excel file.
 */
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Controls;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;

/// <summary>
/// Lógica interna para RelatorioVendasProduto.xaml
/// </summary>
public partial class RelatorioVendasProduto : IRelatorioVendas, INotifyPropertyChanged
{
    /// <summary>
    /// Supplies the rows, the capability flags such as PossuiValor and PossuiQuilos, and the type
    /// descriptions. It is assigned once in the constructor and read by the loading, visibility and
    /// totals methods.
    /// </summary>
    readonly Database _virtualDatabase;
    /// <summary>
    /// Because Progress&lt;T&gt; is created in the constructor, it posts reports from the
    /// background load back to the thread that built the control, so setting Progresso from its
    /// callback suits bindings.
    /// </summary>
    readonly Progress<double> _progresso;
    /// <summary>
    /// Holds the full, unfiltered result of the last load and stays null until AtualizaAsync's
    /// background task assigns it. CarregaTotais compares its count with RepositorioVisivel to tell
    /// whether a search is active, and Busca always searches from it.
    /// </summary>
    List<RelatorioVendasProdutoList> _repositorio;

    /// <summary>
    /// Holds the fraction reported by the list builder during a load and is reset to 0 when
    /// AtualizaAsync starts. Like every bindable property here, the setter returns early on an
    /// equal value, so no redundant PropertyChanged is raised.
    /// </summary>
    public double Progresso
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// True while AtualizaAsync waits on the background load. It is set back to false only on the
    /// success path, after the totals have been computed.
    /// </summary>
    public bool Carregando
    {
        get => field;
        private set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Rows currently bound to the grid: a copy of the full list after a load, or the search result
    /// after Busca. Equals on a List compares references, so each newly built list assigned here
    /// raises PropertyChanged even when its content matches.
    /// </summary>
    public List<RelatorioVendasProdutoList> RepositorioVisivel
    {
        get => field;
        private set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public bool DataGridVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public DataGridClipboardCopyMode TipoCopiaDatagrid
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Product name column header: its title is the singular product description and its total text
    /// is the visible row count with singular or plural wording, as built by CarregaTotais.
    /// </summary>
    public ColunaTotal NomeHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// This header and those after it each hold a ColunaTotal built by CarregaTotais. Headers tied
    /// to a Possui flag are assigned only when that flag is set, so otherwise they keep whatever
    /// they held before, starting at null. Equality is whatever ColunaTotal's Equals provides.
    /// </summary>
    public ColunaTotal ValorHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal ValorPercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal ValorMedioHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal RentabilidadeHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal RentabilidadePercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal QuantidadeHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal QuantidadePercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal QuilosHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal QuilosPercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal LitrosHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal LitrosPercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal MetrosHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal MetrosPercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The Valor1 to Valor5 headers take their title from the database's plural description of the
    /// matching eTipo value, and their percentage headers prefix it with "% ".
    /// </summary>
    public ColunaTotal Valor1Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor1PercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor2Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor2PercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor3Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor3PercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor4Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor4PercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor5Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Valor5PercentualHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The Pedidos, Clientes and DiasEntrePedidos headers show a dash while a search is active,
    /// because their figures are taken from the whole database rather than from the visible rows.
    /// </summary>
    public ColunaTotal PedidosHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal ClientesHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal MargemHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal DiasEntrePedidosHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal ValorPorDiaHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal DiasUltimaVendaHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// CarregaTotais always fills this header with a dash styled as money. DiasUltimaVendaHeader is
    /// likewise always a dash.
    /// </summary>
    public ColunaTotal ValorUltimaVendaHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The Grupo, Subgrupo, Linha and Marca headers show how many distinct values of that field the
    /// visible rows contain, with the count followed by the lower-cased type description.
    /// </summary>
    public ColunaTotal GrupoHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal SubgrupoHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal LinhaHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal MarcaHeader
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The Campo1 to Campo5 headers are built by the local helper inside CarregaTotais, and each is
    /// set to null when its ProdutoCampo type is not active in the database.
    /// </summary>
    public ColunaTotal Campo1Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Campo2Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Campo3Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Campo4Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public ColunaTotal Campo5Header
    {
        get => field;
        set
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// All column visibility flags start true, so every column shows until VisibilidadeColunas runs
    /// after the first load and narrows them to what the database offers.
    /// </summary>
    public bool NomeVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    /// <summary>
    /// Several computed flags read this value, so the setter also raises PropertyChanged for each
    /// of them. Without these extra notifications, the bound percentage, average, margin, per-day
    /// and last-sale columns would not react when the value column is hidden.
    /// </summary>
    public bool ValorVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(ValorPercentualVisivel));
            OnPropertyChanged(nameof(ValorMedioVisivel));
            OnPropertyChanged(nameof(MargemVisivel));
            OnPropertyChanged(nameof(TicketMedioVisivel));
            OnPropertyChanged(nameof(ValorPorDiaVisivel));
            OnPropertyChanged(nameof(ValorUltimaVendaVisivel));
            OnPropertyChanged();
        }
    } = true;

    /// <summary>
    /// A percentage column needs both its base column and ExibeColunasPercentual.
    /// ExibeColunasPercentual starts false, so every percentage column is hidden until it is
    /// switched on.
    /// </summary>
    public bool ValorPercentualVisivel => ValorVisivel && ExibeColunasPercentual;

    /// <summary>
    /// Margin depends on both value and profitability, so this setter notifies MargemVisivel as
    /// well as its own percentage column.
    /// </summary>
    public bool RentabilidadeVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(RentabilidadePercentualVisivel));
            OnPropertyChanged(nameof(MargemVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool RentabilidadePercentualVisivel => RentabilidadeVisivel && ExibeColunasPercentual;

    /// <summary>
    /// VisibilidadeColunas leaves this flag untouched, so after loading it stays at its initial
    /// true value.
    /// </summary>
    public bool QuantidadeVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(QuantidadePercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool QuantidadePercentualVisivel => QuantidadeVisivel && ExibeColunasPercentual;

    public bool QuilosVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(QuilosPercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool QuilosPercentualVisivel => QuilosVisivel && ExibeColunasPercentual;

    public bool LitrosVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(LitrosPercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool LitrosPercentualVisivel => LitrosVisivel && ExibeColunasPercentual;

    public bool MetrosVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(MetrosPercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool MetrosPercentualVisivel => MetrosVisivel && ExibeColunasPercentual;

    public bool Valor1Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(Valor1PercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool Valor1PercentualVisivel => Valor1Visivel && ExibeColunasPercentual;

    public bool Valor2Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(Valor2PercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool Valor2PercentualVisivel => Valor2Visivel && ExibeColunasPercentual;

    public bool Valor3Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(Valor3PercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool Valor3PercentualVisivel => Valor3Visivel && ExibeColunasPercentual;

    public bool Valor4Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(Valor4PercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool Valor4PercentualVisivel => Valor4Visivel && ExibeColunasPercentual;

    public bool Valor5Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(Valor5PercentualVisivel));
            OnPropertyChanged();
        }
    } = true;

    public bool Valor5PercentualVisivel => Valor5Visivel && ExibeColunasPercentual;

    /// <summary>
    /// The Pedidos, Clientes, DiasEntrePedidos and DiasUltimaVenda flags are also not assigned by
    /// VisibilidadeColunas.
    /// </summary>
    public bool PedidosVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool ClientesVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    /// <summary>
    /// These computed flags follow ValorVisivel alone, and their change notifications come only
    /// from the ValorVisivel setter.
    /// </summary>
    public bool ValorMedioVisivel => ValorVisivel;

    /// <summary>
    /// With two plain bool operands, the non-short-circuit &amp; gives the same result as
    /// &amp;&amp;: true only when both the value and profitability columns are shown.
    /// </summary>
    public bool MargemVisivel => ValorVisivel & RentabilidadeVisivel;

    public bool TicketMedioVisivel => ValorVisivel;

    public bool DiasEntrePedidosVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool ValorPorDiaVisivel => ValorVisivel;

    public bool DiasUltimaVendaVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool ValorUltimaVendaVisivel => ValorVisivel;

    /// <summary>
    /// The flags from Grupo through Campo5 are set from TipoEstaAtivo in VisibilidadeColunas.
    /// </summary>
    public bool GrupoVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool SubgrupoVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool LinhaVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool MarcaVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool Campo1Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool Campo2Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool Campo3Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool Campo4Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool Campo5Visivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = true;

    /// <summary>
    /// Master switch for the eleven percentage columns. Since each percentage flag is computed from
    /// it, the setter raises a notification for every one of them before its own.
    /// </summary>
    public bool ExibeColunasPercentual
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged(nameof(ValorPercentualVisivel));
            OnPropertyChanged(nameof(RentabilidadePercentualVisivel));
            OnPropertyChanged(nameof(QuantidadePercentualVisivel));
            OnPropertyChanged(nameof(QuilosPercentualVisivel));
            OnPropertyChanged(nameof(LitrosPercentualVisivel));
            OnPropertyChanged(nameof(MetrosPercentualVisivel));
            OnPropertyChanged(nameof(Valor1PercentualVisivel));
            OnPropertyChanged(nameof(Valor2PercentualVisivel));
            OnPropertyChanged(nameof(Valor3PercentualVisivel));
            OnPropertyChanged(nameof(Valor4PercentualVisivel));
            OnPropertyChanged(nameof(Valor5PercentualVisivel));
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Raised from grid selection changes, carrying one product filter per selected row.
    /// </summary>
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
    /// <summary>
    /// Raised only after a load has finished and the totals are in place.
    /// </summary>
    public event EventHandler DadosAtualizados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
    public event PropertyChangedEventHandler PropertyChanged;

#pragma warning disable CS0067 // O evento nunca é usado
    public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
#pragma warning restore CS0067

    public eModulo TipoModulo => eModulo.DashboardVendas;

    /// <summary>
    /// Serves as the report title and is written to the log when the control loads.
    /// </summary>
    public string Nome => "Relatório de vendas por produtos";

    public bool PermiteBusca => true;

    /// <summary>
    /// Filter type attached to each selection filter. Its setter is private and is not called in
    /// this class, so it stays Produto.
    /// </summary>
    public eTipo TipoFiltro
    {
        get => field;
        private set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    } = eTipo.Produto;

    /// <summary>
    /// True before the first load completes, while _repositorio is still null. Afterwards it is
    /// true only if the load returned at least one row; an active search does not change it.
    /// </summary>
    public bool PossuiResultado => _repositorio == null || _repositorio.Any();

    public bool PainelVisivel
    {
        get => field;
        set
        {
            if (field == value) return;
            field = value;
            OnPropertyChanged();
        }
    }

    public bool PossuiPainel => false;

    /// <summary>
    /// Binds the control to one Database instance and uses permiteExportar to choose whether a grid
    /// copy includes headers or is disabled. The Progress instance is created here, on the thread
    /// building the control, so its callbacks return to that thread.
    /// </summary>
    public RelatorioVendasProduto(Database database, bool permiteExportar)
    {
        InitializeComponent();
        _virtualDatabase = database;
        _progresso = new Progress<double>();
        _progresso.ProgressChanged += _progresso_ProgressChanged;
        TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
    }

    /// <summary>
    /// Runs on the context captured by _progresso and forwards each reported value to the bindable
    /// Progresso.
    /// </summary>
    void _progresso_ProgressChanged(object sender, double e)
    {
        Progresso = e;
    }

    /// <summary>
    /// Builds the full product list on a thread-pool task. Back on the calling context, it
    /// publishes a copy as the visible rows, computes the totals, clears Carregando and raises
    /// DadosAtualizados. An exception in any of these steps is logged and shown in a message box,
    /// and the method returns normally.
    /// </summary>
    public async Task AtualizaAsync()
    {
        Progresso = 0;
        Carregando = true;

        try
        {
            // Only the list build runs off the calling thread. ToList materializes whatever Lista
            // returns inside the task, so the work and its progress reports finish before the
            // await resumes.
            await Task.Run(() => _repositorio = RelatorioVendasProdutoList.Lista(_virtualDatabase, _progresso).ToList());

            // A separate copy keeps _repositorio intact when Busca later replaces the visible
            // rows. Right after a load the two counts are equal, so CarregaTotais sees no
            // filtering.
            RepositorioVisivel = _repositorio.ToList();

            // Must come after both lists are set, because CarregaTotais reads RepositorioVisivel
            // and _repositorio.
            CarregaTotais();

            Carregando = false;

            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }
        catch (Exception ex)
        {
            // Failures are logged with Serilog and then reported to the user in a modal error box.
            Serilog.Log.Error(ex, "[Relatório vendas produtos]: Erro");
            System.Windows.MessageBox.Show("Desculpe, não foi possível carregar esse relatório. Se o problema persistir, reinstale o Cyreren BI.",
                "Erro", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        }

    }

    /// <summary>
    /// Aligns column flags with the measures the database holds and the product classification
    /// types it has active. It runs after AtualizaAsync in the load handler. Each assignment goes
    /// through a setter, so dependent percentage and KPI flags are notified too.
    /// </summary>
    void VisibilidadeColunas()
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

        GrupoVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Grupo);
        SubgrupoVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Subgrupo);
        LinhaVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Linha);
        MarcaVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Marca);
        Campo1Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ProdutoCampo1);
        Campo2Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ProdutoCampo2);
        Campo3Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ProdutoCampo3);
        Campo4Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ProdutoCampo4);
        Campo5Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ProdutoCampo5);
    }

    /// <summary>
    /// Rebuilds every header from the visible rows. For example, 120 loaded rows narrowed by a
    /// search to 15 make houveFiltragem true. Most percentage totals then become the sum of those
    /// 15 rows' shares. With all 120 rows, those totals are fixed at 1 and the database-wide KPIs
    /// are computed.
    /// </summary>
    void CarregaTotais()
    {
        // Read once, so every total and the local helper work on the same list even if the
        // property is replaced later.
        var repositorioVisivel = RepositorioVisivel;

        // Busca always produces a new list, so counts are compared rather than references. A
        // search that matches every row therefore counts as no filtering.
        var houveFiltragem = RepositorioVisivel.Count != _repositorio.Count;

        // Sums for measures the database lacks are skipped and left at zero, and their headers are
        // not rebuilt below.
        var totalValor = _virtualDatabase.PossuiValor
            ? repositorioVisivel.Sum(v => v.Valor)
            : Decimal.Zero;
        var totalRentabilidade = _virtualDatabase.PossuiRentabilidade
            ? repositorioVisivel.Sum(v => v.Rentabilidade)
            : Decimal.Zero;
        // Quantity is always summed, because its header is always built and it is the divisor of
        // the average value.
        var totalQuantidade = repositorioVisivel.Sum(v => v.Quantidade);
        var totalLitros = _virtualDatabase.PossuiLitros ? repositorioVisivel.Sum(v => v.Litros) : 0;
        var totalQuilos = _virtualDatabase.PossuiQuilos ? repositorioVisivel.Sum(v => v.Quilos) : 0;
        var totalMetros = _virtualDatabase.PossuiMetros ? repositorioVisivel.Sum(v => v.Metros) : 0;
        var totalValor1 = _virtualDatabase.PossuiValor1 ? repositorioVisivel.Sum(v => v.Valor1) : Decimal.Zero;
        var totalValor2 = _virtualDatabase.PossuiValor2 ? repositorioVisivel.Sum(v => v.Valor2) : Decimal.Zero;
        var totalValor3 = _virtualDatabase.PossuiValor3 ? repositorioVisivel.Sum(v => v.Valor3) : Decimal.Zero;
        var totalValor4 = _virtualDatabase.PossuiValor4 ? repositorioVisivel.Sum(v => v.Valor4) : Decimal.Zero;
        var totalValor5 = _virtualDatabase.PossuiValor5 ? repositorioVisivel.Sum(v => v.Valor5) : Decimal.Zero;

        var totalGrupos = repositorioVisivel.Count;
        // Uses the plural when the count is not 1, so zero rows read in the plural.
        var textoTotalGrupos = _virtualDatabase.DescricaoTipo(eTipo.Produto, totalGrupos != 1);
        NomeHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Produto),
            totalGrupos.FormatAsNumeric() + " " + textoTotalGrupos);

        // Value headers are rebuilt only when the database carries value data. Otherwise they keep
        // their previous content.
        if (_virtualDatabase.PossuiValor)
        {
            ValorHeader = new ColunaTotal("Valor",
                totalValor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            // Without filtering, the share is shown as exactly 1 rather than summed from the rows.
            var totalValorPercentual = houveFiltragem
                ? repositorioVisivel.Sum(r => r.ValorPercentual)
                : 1;
            ValorPercentualHeader = new ColunaTotal("% Valor",
                totalValorPercentual.FormatAsPercentage(),
                eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            // Average value per unit: a total value of 5000 over a quantity of 200 gives 25. A
            // zero quantity yields zero instead of a division by zero.
            var ticketMedio = totalQuantidade == 0 ? Decimal.Zero : totalValor / totalQuantidade;
            ValorMedioHeader = new ColunaTotal("Valor médio",
                ticketMedio.FormatAsMoney(),
                eEstiloTotalColuna.Dinheiro,
                eCorDestaque.KPI);
            // The weekday average is taken from the whole database. Under filtering it is not
            // computed, and the header shows a dash styled as text.
            var valorMedioDiaSemana = houveFiltragem
                ? Decimal.Zero
                : CalculadoraKPI.ValorMedioPorDiaDaSemana(_virtualDatabase);
            ValorPorDiaHeader = new ColunaTotal("Valor médio por dia de semana",
                houveFiltragem ? "-" : valorMedioDiaSemana.FormatAsMoney(),
                houveFiltragem ? eEstiloTotalColuna.Texto : eEstiloTotalColuna.Dinheiro,
                eCorDestaque.KPI);
            ValorUltimaVendaHeader = new ColunaTotal("Valor da última venda", "-",
                eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
        }

        if (_virtualDatabase.PossuiRentabilidade)
        {
            RentabilidadeHeader = new ColunaTotal("Rentabilidade",
                totalRentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var totalRentabilidadePercentual = houveFiltragem
                ? repositorioVisivel.Sum(r => r.RentabilidadePercentual)
                : 1;
            RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade",
                totalRentabilidadePercentual.FormatAsPercentage(),
                eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        // Margin needs both totals, so it is rebuilt only when the database has both value and
        // profitability.
        if (_virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade)
        {
            var margem = CalculadoraKPI.Margem(totalValor, totalRentabilidade);
            MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual,
                eCorDestaque.KPI);
        }

        // Quantity headers are built unconditionally, following the same filtered and unfiltered
        // rule as the value share.
        QuantidadeHeader = new ColunaTotal("Quantidade",
            totalQuantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
        var totalQuantidadePercentual = houveFiltragem
            ? repositorioVisivel.Sum(r => r.QuantidadePercentual)
            : 1;
        QuantidadePercentualHeader = new ColunaTotal("% Quantidade",
            totalQuantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

        if (_virtualDatabase.PossuiQuilos)
        {
            // The title is the database's plural description of the measure type, and the
            // percentage header prefixes it with "% ". Litros and Metros follow the same pattern.
            var nomeTipoQuilos = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
            QuilosHeader = new ColunaTotal(nomeTipoQuilos,
                totalQuilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            var totalQuilosPercentual = houveFiltragem
                ? repositorioVisivel.Sum(r => r.QuilosPercentual)
                : 1;
            QuilosPercentualHeader = new ColunaTotal("% " + nomeTipoQuilos,
                totalQuilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiLitros)
        {
            var nomeTipoLitros = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);
            LitrosHeader = new ColunaTotal(nomeTipoLitros,
                totalLitros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            var totalLitrosPercentual = houveFiltragem
                ? repositorioVisivel.Sum(r => r.LitrosPercentual)
                : 1;
            LitrosPercentualHeader = new ColunaTotal("% " + nomeTipoLitros,
                totalLitrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiMetros)
        {
            var nomeTipoMetros = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);
            MetrosHeader = new ColunaTotal(nomeTipoMetros,
                totalMetros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            var totalMetrosPercentual = houveFiltragem
                ? repositorioVisivel.Sum(r => r.MetrosPercentual)
                : 1;
            MetrosPercentualHeader = new ColunaTotal("% " + nomeTipoMetros,
                totalMetrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor1)
        {
            var nomeTipoValor1 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
            Valor1Header = new ColunaTotal(nomeTipoValor1,
                totalValor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            // The Valor1 to Valor5 percentage totals are always summed from the visible rows.
            // Unlike the measures above, they have no fixed value for the unfiltered case.
            var totalValor1Percentual = repositorioVisivel.Sum(x => x.Valor1Percentual);
            Valor1PercentualHeader = new ColunaTotal("% " + nomeTipoValor1,
                totalValor1Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor2)
        {
            var nomeTipoValor2 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
            Valor2Header = new ColunaTotal(nomeTipoValor2,
                totalValor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var totalValor2Percentual = repositorioVisivel.Sum(x => x.Valor2Percentual);
            Valor2PercentualHeader = new ColunaTotal("% " + nomeTipoValor2,
                totalValor2Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor3)
        {
            var nomeTipoValor3 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
            Valor3Header = new ColunaTotal(nomeTipoValor3,
                totalValor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var totalValor3Percentual = repositorioVisivel.Sum(x => x.Valor3Percentual);
            Valor3PercentualHeader = new ColunaTotal("% " + nomeTipoValor3,
                totalValor3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor4)
        {
            var nomeTipoValor4 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
            Valor4Header = new ColunaTotal(nomeTipoValor4,
                totalValor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var totalValor4Percentual = repositorioVisivel.Sum(x => x.Valor4Percentual);
            Valor4PercentualHeader = new ColunaTotal("% " + nomeTipoValor4,
                totalValor4Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        if (_virtualDatabase.PossuiValor5)
        {
            var nomeTipoValor5 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
            Valor5Header = new ColunaTotal(nomeTipoValor5,
                totalValor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            var totalValor5Percentual = repositorioVisivel.Sum(x => x.Valor5Percentual);
            Valor5PercentualHeader = new ColunaTotal("% " + nomeTipoValor5,
                totalValor5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
        }

        // Order and customer counts cover the whole database, so they are counted only when no
        // search is active and are replaced by a dash otherwise.
        var qtdeVendas = houveFiltragem ? 0 : _virtualDatabase.Vendas.Count();
        PedidosHeader = new ColunaTotal("Pedidos", houveFiltragem ? "-" : qtdeVendas.FormatAsNumeric(),
            eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
        var qtdeClientes = houveFiltragem ? 0 : _virtualDatabase.Clientes.Count();
        ClientesHeader = new ColunaTotal("Clientes", houveFiltragem ? "-" : qtdeClientes.FormatAsNumeric(),
            eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

        // Purchase frequency in days also comes from the whole database and follows the same dash
        // rule under filtering.
        var frequenciaCompraDias =
            houveFiltragem ? 0 : CalculadoraKPI.FrequenciaCompraEmDias(_virtualDatabase);
        DiasEntrePedidosHeader = new ColunaTotal("Uma venda ocorre a cada quantos dias",
            houveFiltragem ? "-" : frequenciaCompraDias.FormatAsNumericWithDecimalPlaces(2),
            eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

        // Always a dash, styled as numeric.
        DiasUltimaVendaHeader = new ColunaTotal("Dias desde a última venda", "-", eEstiloTotalColuna.Numerico,
            eCorDestaque.KPI);

        // Counts distinct values across the visible rows: rows in groups A, A and B give 2. Here
        // the plural is used only when the count is greater than 1, so zero reads in the singular,
        // unlike the product header.
        var quantidadeGrupos = repositorioVisivel.Select(r => r.Grupo).Distinct().Count();
        GrupoHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Grupo),
            $"{quantidadeGrupos} {_virtualDatabase.DescricaoTipo(eTipo.Grupo, quantidadeGrupos > 1).ToLower()}",
            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        var quantidadeSubGrupos = repositorioVisivel.Select(r => r.Subgrupo).Distinct().Count();
        SubgrupoHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Subgrupo),
            $"{quantidadeSubGrupos} {_virtualDatabase.DescricaoTipo(eTipo.Subgrupo, quantidadeSubGrupos > 1).ToLower()}",
            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        var quantidadeLinha = repositorioVisivel.Select(r => r.Linha).Distinct().Count();
        LinhaHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Linha),
            $"{quantidadeLinha} {_virtualDatabase.DescricaoTipo(eTipo.Linha, quantidadeLinha > 1).ToLower()}",
            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        var quantidadeMarca = repositorioVisivel.Select(r => r.Marca).Distinct().Count();
        MarcaHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Marca),
            $"{quantidadeMarca} {_virtualDatabase.DescricaoTipo(eTipo.Marca, quantidadeMarca > 1).ToLower()}",
            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

        // The five extra product fields share one helper that receives the field's type and a
        // selector that reads that field from each row.
        Campo1Header = FormataColunaCampoAdicional(eTipo.ProdutoCampo1, (vm => vm.Campo1));
        Campo2Header = FormataColunaCampoAdicional(eTipo.ProdutoCampo2, (vm => vm.Campo2));
        Campo3Header = FormataColunaCampoAdicional(eTipo.ProdutoCampo3, (vm => vm.Campo3));
        Campo4Header = FormataColunaCampoAdicional(eTipo.ProdutoCampo4, (vm => vm.Campo4));
        Campo5Header = FormataColunaCampoAdicional(eTipo.ProdutoCampo5, (vm => vm.Campo5));

        // Local helper that reads repositorioVisivel from the enclosing method. For an active
        // type, it counts distinct field values and uses the singular description for exactly one
        // value and the plural otherwise, lower-cased. For an inactive type, it returns null.
        ColunaTotal FormataColunaCampoAdicional(eTipo tipo, Func<RelatorioVendasProdutoList, string> getValorFromVM)
        {
            if (_virtualDatabase.TipoEstaAtivo(tipo))
            {
                var quantidade = repositorioVisivel.Select(getValorFromVM).Distinct().Count();
                var textoCampoSingular = _virtualDatabase.DescricaoTipoSingular(tipo);
                var textoCampoPlural = _virtualDatabase.DescricaoTipoPlural(tipo);
                return new ColunaTotal(textoCampoSingular,
                    $"{quantidade} {(quantidade == 1 ? textoCampoSingular : textoCampoPlural).ToLower()}",
                    eEstiloTotalColuna.Texto,
                    eCorDestaque.Informacao);
            }

            return null;
        }
    }

    /// <summary>
    /// Runs when the control loads. It awaits the data, then adjusts column visibility, and only
    /// then sets DataGridVisivel. AtualizaAsync catches its own load errors, so they do not escape
    /// this async void handler.
    /// </summary>
    async void UserControl_Loaded(object sender, System.Windows.RoutedEventArgs e)
    {
        await AtualizaAsync();
        VisibilidadeColunas();
        DataGridVisivel = true;

        Serilog.Log.Information(Nome);
    }

    /// <summary>
    /// Maps every selected row to a Filtro of TipoFiltro keyed by product ID and name. The lazy
    /// query is materialized by ToList when the event is raised, so the handler receives the
    /// selection as it stands at that moment.
    /// </summary>
    void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        var filtros = dataGrid.SelectedItems.Cast<RelatorioVendasProdutoList>()
            .Select(item => new Filtro(TipoFiltro, item.ProdutoID, item.Nome));

        FiltrosSelecionadosAlterados(this,
            new FiltrosSelecionadosRelatorioEventArgs(filtros.ToList()));
    }

    /// <summary>
    /// Replaces the visible rows with the search result and recomputes the totals. A non-blank term
    /// then selects every matching row, which publishes them as filters through SelectionChanged. A
    /// blank term clears the selection and, with it, the filters.
    /// </summary>
    public void Busca(string termo)
    {
        // Each search starts from the full _repositorio, so consecutive searches do not narrow one
        // another.
        RepositorioVisivel = _repositorio.Busca(termo).ToList();

        CarregaTotais();

        if (!string.IsNullOrWhiteSpace(termo))
            dataGrid.SelectAll();
        else
            dataGrid.UnselectAll();
    }

    public string GetCSVContent()
    {
        // The CSV is produced by an extension on the grid, from what the grid holds.
        return dataGrid.GetCSVFromObject();
    }

    public void CopiarConteudoParaAreaDeTransferencia()
    {
        dataGrid.Copiar();
    }

    /// <summary>
    /// Writes the visible rows to an Excel file at the given path. The DataTable built from the
    /// grid and RepositorioVisivel is disposed by the using declaration once the awaited save
    /// finishes.
    /// </summary>
    public async Task SaveExcelFile(string caminho)
    {
        // This check runs before any export work and throws ArgumentException if the named grid
        // element is null.
        if (dataGrid == null) throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));

        using var dataTable = dataGrid.ToDataTable(RepositorioVisivel);
        await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
    }

    /// <summary>
    /// CallerMemberName supplies the calling property's name, so setters can call this without
    /// arguments. Notifications for computed flags pass the name explicitly through nameof.
    /// </summary>
    protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
