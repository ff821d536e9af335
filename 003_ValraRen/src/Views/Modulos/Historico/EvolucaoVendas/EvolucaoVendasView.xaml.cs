/*
 * Backs a sales-evolution module screen, exposing bindable summary figures (total, average,
 * average growth, last period, forecast), chart series and axes, table rows with column header
 * totals, and the members the host reads through IModulo. Every property setter compares the new
 * value with the stored one and raises PropertyChanged only on a change, and many also raise the
 * names of values derived from them. Changing TipoPeriodo or TipoValor starts an asynchronous
 * reload through Atualiza followed by SalvaPreferencias, skipped while EstaProcessando is true.
 * Changing TipoGrafico only remaps and republishes the existing series, with no reload.
 */
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.SKCharts;
using ValraRen.Configuration;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Model;
using ValraRen.Views.Controls.PopupCompartilhamento;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Controls.Simple;
using SkiaSharp;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.Json;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

#nullable enable
namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
  public partial class EvolucaoVendasView : System.Windows.Controls.UserControl, IModulo, System.IDisposable, System.ComponentModel.INotifyPropertyChanged
  {
    private readonly IConfiguracoesModulo _configuracoesModulo;
    private readonly Progress<double> _progresso;
    private readonly Usuario _usuario;
    private readonly string _token;
    /// <summary>
    /// While false, OnTipoGraficoChanged stops after toggling the second series' visibility, so it
    /// neither reconfigures the chart mapping nor saves preferences.
    /// </summary>
    private bool _moduloIniciado;
    /// <summary>
    /// Nullable; OnTipoValorChanged reports the chosen value type to it only when it has been
    /// assigned.
    /// </summary>
    private TiposRecomendacoesManager? _tiposRecomendacao;
    private List<EvolucaoItemComAno>? _evolucao;
    private bool _permiteCompartilhar;
    private Database? _virtualDatabase;
    private List<eTipoSelecao> _sugestoes;
    private eTipoGrafico _tipoGrafico;
    private string? _valorTotalFormatado;
    private string? _mediaFormatada;
    /// <summary>
    /// Together with _crescimentoPercentualMedio, feeds CrescimentoMedioFormatado; a value of
    /// exactly zero makes that text "-".
    /// </summary>
    private Decimal _crescimentoMedio;
    private float _crescimentoPercentualMedio;
    private string? _valorUltimoPeriodo;
    private List<ISeries>? _series;
    private List<Axis>? _xAxes;
    private List<Axis>? _yAxes;
    private bool _graficoCarregado;
    private bool _permiteClicarGrafico;
    /// <summary>
    /// Null means no forecast; PrevisaoFormatada shows "-" for null and for zero alike.
    /// </summary>
    private Decimal? _previsao;
    private ColunaTotal _periodoHeader;
    private ColunaTotal _valorHeader;
    private ColunaTotal _evolucaoHeader;
    private ColunaTotal _diferencaHeader;
    private ColunaTotal _valorAnoAnteriorHeader;
    private ColunaTotal _evolucaoAnoAnteriorHeader;
    private ColunaTotal _diferencaAnoHeader;
    private bool _evolucaoAnoVisivel;
    private Style? _estiloColunaValor;
    private Style? _estiloColunaValorRight;
    private double _progressoAtual;
    private bool _avisoPeriodoParcial;
    private string? _nomePeriodoParcial;
    private DataGridClipboardCopyMode _tipoCopiaDatagrid;
    private bool _telaCheia;
    private bool _telaGrande;
    private bool _relatorioVisivel;
    private bool _graficoPermitido;
    private bool _estaProcessando;
    /// <summary>
    /// Starts at 800 and changes only through the LarguraMinimaTelaGrande setter.
    /// </summary>
    private double _larguraMinimaTelaGrande = 800;

    public bool PermiteCompartilhar
    {
      get => this._permiteCompartilhar;
      private set
      {
        // Equal values return before the field is written, so bindings get no event and dependent
        // work is not repeated; every property setter in this class follows this compare, store,
        // notify order.
        if (this._permiteCompartilhar == value)
          return;
        this._permiteCompartilhar = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs("PermiteCompartilhar"));
      }
    }

    /// <summary>
    /// Each read builds a new delegate over SaveExcelFile; the caller supplies the string argument
    /// and awaits the returned task.
    /// </summary>
    public Func<string, Task> CreateExcelFile => new Func<string, Task>(this.SaveExcelFile);

    /// <summary>
    /// Each read returns a new delegate that calls Copiar on the dataGrid element when invoked, not
    /// when the property is read.
    /// </summary>
    public Action CopiarConteudo => () => this.dataGrid.Copiar();

    public string NomeModuloCompartilhamento
    {
      get
      {
        // Built on every read from the current elements, lowercased with the current culture; for
        // example, a plural value name "Vendas" and a singular period name "Mês" give "Relatório
        // de evolução de vendas por mês".
        return "Relatório de evolução de " + this.ElementoValor.NomePlural.ToLower() + " por " + this.ElementoSelecao.NomeSingular.ToLower();
      }
    }

    public Database? VirtualDatabase
    {
      get => this._virtualDatabase;
      private set
      {
        // ElementoSelecao, ElementoValor and every title below are resolved through
        // ElementoFactory with this database, so all of them are renotified here; the property's
        // own name is raised last.
        if (object.Equals(this._virtualDatabase, value))
          return;
        this._virtualDatabase = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs("ElementoSelecao"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("NomeModuloCompartilhamento"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloMedia"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloCrescimento"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloValorUltimoPeriodo"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloPrevisao"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("ElementoValor"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloValor"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("CrescimentoMedioFormatado"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("PrevisaoFormatada"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("NaoExibirTotais"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("PossuiResultado"));
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (VirtualDatabase)));
      }
    }

    public eTipoSelecao TipoPeriodo
    {
      get => this._tipoPeriodo;
      set
      {
        if (this._tipoPeriodo == value)
          return;
        this._tipoPeriodo = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs("ElementoSelecao"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("NomeModuloCompartilhamento"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloMedia"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloCrescimento"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloValorUltimoPeriodo"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloPrevisao"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("DescricaoDetalhamento"));
        // OnTipoPeriodoChanged is async void, so it runs synchronously until its first await
        // inside Atualiza and then returns; the TipoPeriodo notification below can fire while the
        // reload is still running, and reload errors are handled inside that method rather than
        // here.
        this.OnTipoPeriodoChanged();
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (TipoPeriodo)));
      }
    }

    public eTipoSelecao TipoValor
    {
      get => this._tipoValor;
      set
      {
        if (this._tipoValor == value)
          return;
        this._tipoValor = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs("ElementoValor"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("NomeModuloCompartilhamento"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("TituloValor"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("CrescimentoMedioFormatado"));
        this.OnPropertyChanged(new PropertyChangedEventArgs("PrevisaoFormatada"));
        // As with TipoPeriodo, the value-derived titles are renotified first, then the reload
        // starts without being awaited, then TipoValor itself is raised.
        this.OnTipoValorChanged();
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (TipoValor)));
      }
    }

    public IElementoFiltro ElementoSelecao
    {
      // Never cached: each read asks ElementoFactory again with the current TipoPeriodo and
      // database, which is why the setters of both must raise ElementoSelecao.
      get => ElementoFactory.GetElementoFiltro(this.TipoPeriodo, this.VirtualDatabase);
    }

    /// <summary>
    /// Resolved on every read from TipoValor and the current database, like ElementoSelecao.
    /// </summary>
    public IElemento ElementoValor => ElementoFactory.GetElemento(this.TipoValor, this.VirtualDatabase);

    public List<eTipoSelecao> NaoExibirTotais
    {
      get
      {
        // Collects the types of every element whose PermiteHistorico is false; a new list is built
        // on each read, so callers can change it without touching the factory's data.
        return ElementoFactory.GetElementos(this.VirtualDatabase).Where<IElemento>(x => !x.PermiteHistorico).Select<IElemento, eTipoSelecao>(x => x.TipoElemento).ToList<eTipoSelecao>();
      }
    }

    public List<eTipoSelecao> Sugestoes
    {
      get => this._sugestoes;
      private set
      {
        if (object.Equals(this._sugestoes, value))
          return;
        this._sugestoes = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (Sugestoes)));
      }
    }

    /// <summary>
    /// A new list is produced by GetTiposGraficos on each read.
    /// </summary>
    public List<TipoGraficoItem> TiposGraficos => this.GetTiposGraficos();

    public eTipoGrafico TipoGrafico
    {
      get => this._tipoGrafico;
      set
      {
        if (this._tipoGrafico == value)
          return;
        this._tipoGrafico = value;
        this.OnTipoGraficoChanged();
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (TipoGrafico)));
      }
    }

    public void OnTipoGraficoChanged()
    {
      // This toggle runs before the start check, so it applies whenever at least two series exist:
      // the second series is visible only for the Total chart type.
      if (this.Series != null && this.Series.Count > 1)
        this.Series[1].IsVisible = this.TipoGrafico == eTipoGrafico.Total;
      if (!this._moduloIniciado || this.Series == null)
        return;
      this.ConfiguraGraficoMapper();
      // Series is reassigned to a copy because its setter compares references; assigning the same
      // list would return early and the chart would not rebind to the new mapping.
      this.Series = this.Series.ToList<ISeries>();
      // Reached only after the module has started and series exist, so a chart type set earlier is
      // not persisted here.
      this.SalvaPreferencias();
    }

    public string TituloValor => this.ElementoValor.NomePlural;

    public string? ValorTotalFomatado
    {
      get => this._valorTotalFormatado;
      private set
      {
        if (string.Equals(this._valorTotalFormatado, value, StringComparison.Ordinal))
          return;
        this._valorTotalFormatado = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (ValorTotalFomatado)));
      }
    }

    public string TituloMedia => "Média por " + this.ElementoSelecao.NomeSingular.ToLower();

    public string? MediaFormatada
    {
      get => this._mediaFormatada;
      private set
      {
        if (string.Equals(this._mediaFormatada, value, StringComparison.Ordinal))
          return;
        this._mediaFormatada = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (MediaFormatada)));
      }
    }

    public string TituloCrescimento
    {
      get
      {
        return "Crescimento médio por " + this.ElementoSelecao.NomeSingular.ToLower();
      }
    }

    public Decimal CrescimentoMedio
    {
      get => this._crescimentoMedio;
      private set
      {
        if (Decimal.Equals(this._crescimentoMedio, value))
          return;
        this._crescimentoMedio = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs("CrescimentoMedioFormatado"));
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (CrescimentoMedio)));
      }
    }

    public float CrescimentoPercentualMedio
    {
      get => this._crescimentoPercentualMedio;
      private set
      {
        if (this._crescimentoPercentualMedio == value)
          return;
        this._crescimentoPercentualMedio = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs("CrescimentoMedioFormatado"));
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (CrescimentoPercentualMedio)));
      }
    }

    public string CrescimentoMedioFormatado
    {
      get
      {
        // Zero shows "-". Otherwise a "+" is prefixed for positive growth and nothing for
        // negative, then the value is formatted by ElementoValor and the float is shown with the
        // P1 format; for example, growth 150 with percentual 0.125 gives "+ <formatted 150> (12.5
        // %)" in a culture with that percent pattern.
        return !(this.CrescimentoMedio == 0M) ? string.Format("{0} {1} ({2:P1})", (this.CrescimentoMedio < 0M ? "" : "+"), this.ElementoValor.FormatoMedia(Convert.ToDouble(this.CrescimentoMedio)), this.CrescimentoPercentualMedio) : "-";
      }
    }

    public string TituloValorUltimoPeriodo
    {
      get
      {
        return "Último " + this.ElementoSelecao.NomeSingular.ToLower();
      }
    }

    public string? ValorUltimoPeriodo
    {
      get => this._valorUltimoPeriodo;
      private set
      {
        if (string.Equals(this._valorUltimoPeriodo, value, StringComparison.Ordinal))
          return;
        this._valorUltimoPeriodo = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (ValorUltimoPeriodo)));
      }
    }

    public string TituloPrevisao
    {
      get
      {
        return "Previsão para o último " + this.ElementoSelecao.NomeSingular.ToLower();
      }
    }

    public string PrevisaoFormatada
    {
      get
      {
        // The forecast is read twice, but only a non-null, non-zero value reaches FormatoTotal
        // after conversion to double; null and zero both fall through to "-".
        Decimal? previsao = this.Previsao;
        if (previsao.HasValue)
        {
          previsao = this.Previsao;
          Decimal zero = 0M;
          if (previsao.GetValueOrDefault() != zero | !previsao.HasValue)
            return this.ElementoValor.FormatoTotal(Convert.ToDouble(this.Previsao));
        }
        return "-";
      }
    }

    public List<ISeries>? Series
    {
      get => this._series;
      set
      {
        // Reference comparison: adding to or removing from the current list raises nothing, so a
        // new list must be assigned for the chart to refresh.
        if (object.Equals(this._series, value))
          return;
        this._series = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (Series)));
      }
    }

    public List<Axis>? XAxes
    {
      get => this._xAxes;
      set
      {
        // Same reference rule as Series: replace the axis list to notify, mutating it in place
        // goes unseen.
        if (object.Equals(this._xAxes, value))
          return;
        this._xAxes = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (XAxes)));
      }
    }

    public List<Axis>? YAxes
    {
      get => this._yAxes;
      set
      {
        if (object.Equals(this._yAxes, value))
          return;
        this._yAxes = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (YAxes)));
      }
    }

    public bool GraficoPermitido
    {
      get => this._graficoPermitido;
      set
      {
        if (this._graficoPermitido == value)
          return;
        this._graficoPermitido = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (GraficoPermitido)));
      }
    }

    public bool GraficoCarregado
    {
      get => this._graficoCarregado;
      set
      {
        if (this._graficoCarregado == value)
          return;
        this._graficoCarregado = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (GraficoCarregado)));
      }
    }

    /// <summary>
    /// Recomputed from TipoPeriodo on each read; the TipoPeriodo setter raises this name so bound
    /// text follows period changes.
    /// </summary>
    public string DescricaoDetalhamento => this.GetDescricaoDetalhamento(this.TipoPeriodo);

    public bool PermiteClicarGrafico
    {
      get => this._permiteClicarGrafico;
      set
      {
        if (this._permiteClicarGrafico == value)
          return;
        this._permiteClicarGrafico = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (PermiteClicarGrafico)));
      }
    }

    public Decimal? Previsao
    {
      get => this._previsao;
      private set
      {
        // Nullable<decimal>.Equals treats two nulls as equal and compares values numerically, so
        // null to null and 1.0 to 1.00 raise no event.
        if (value.Equals(this._previsao))
          return;
        this._previsao = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs("PrevisaoFormatada"));
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (Previsao)));
      }
    }

    public GridLength TamanhoGrafico
    {
      get => this._tamanhoGrafico;
      private set
      {
        if (this._tamanhoGrafico.Equals(value))
          return;
        this._tamanhoGrafico = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (TamanhoGrafico)));
      }
    }

    public List<ItemTabela>? Tabela
    {
      get => this._tabela;
      set
      {
        // Reference comparison, so rows changed inside the same list are not announced; assign a
        // new list to refresh the grid.
        if (object.Equals(this._tabela, value))
          return;
        this._tabela = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (Tabela)));
      }
    }

    public ColunaTotal PeriodoHeader
    {
      get => this._periodoHeader;
      set
      {
        // Uses object.Equals, so whether a new header with the same content is announced depends
        // on how ColunaTotal defines equality; the same applies to the other header properties
        // below.
        if (object.Equals(this._periodoHeader, value))
          return;
        this._periodoHeader = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (PeriodoHeader)));
      }
    }

    public ColunaTotal ValorHeader
    {
      get => this._valorHeader;
      set
      {
        if (object.Equals(this._valorHeader, value))
          return;
        this._valorHeader = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (ValorHeader)));
      }
    }

    public ColunaTotal EvolucaoHeader
    {
      get => this._evolucaoHeader;
      set
      {
        if (object.Equals(this._evolucaoHeader, value))
          return;
        this._evolucaoHeader = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (EvolucaoHeader)));
      }
    }

    public ColunaTotal DiferencaHeader
    {
      get => this._diferencaHeader;
      set
      {
        if (object.Equals(this._diferencaHeader, value))
          return;
        this._diferencaHeader = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (DiferencaHeader)));
      }
    }

    public ColunaTotal ValorAnoAnteriorHeader
    {
      get => this._valorAnoAnteriorHeader;
      set
      {
        if (object.Equals(this._valorAnoAnteriorHeader, value))
          return;
        this._valorAnoAnteriorHeader = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (ValorAnoAnteriorHeader)));
      }
    }

    public ColunaTotal EvolucaoAnoAnteriorHeader
    {
      get => this._evolucaoAnoAnteriorHeader;
      set
      {
        if (object.Equals(this._evolucaoAnoAnteriorHeader, value))
          return;
        this._evolucaoAnoAnteriorHeader = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (EvolucaoAnoAnteriorHeader)));
      }
    }

    public ColunaTotal DiferencaAnoHeader
    {
      get => this._diferencaAnoHeader;
      set
      {
        if (object.Equals(this._diferencaAnoHeader, value))
          return;
        this._diferencaAnoHeader = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (DiferencaAnoHeader)));
      }
    }

    public bool EvolucaoAnoVisivel
    {
      get => this._evolucaoAnoVisivel;
      set
      {
        if (this._evolucaoAnoVisivel == value)
          return;
        this._evolucaoAnoVisivel = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (EvolucaoAnoVisivel)));
      }
    }

    public Style? EstiloColunaValor
    {
      get => this._estiloColunaValor;
      set
      {
        if (object.Equals(this._estiloColunaValor, value))
          return;
        this._estiloColunaValor = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (EstiloColunaValor)));
      }
    }

    public Style? EstiloColunaValorRight
    {
      get => this._estiloColunaValorRight;
      set
      {
        if (object.Equals(this._estiloColunaValorRight, value))
          return;
        this._estiloColunaValorRight = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (EstiloColunaValorRight)));
      }
    }

    public bool DataGridVisivel
    {
      get => this._dataGridVisivel;
      set
      {
        if (this._dataGridVisivel == value)
          return;
        this._dataGridVisivel = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (DataGridVisivel)));
      }
    }

    public double Progresso
    {
      get => this._progressoAtual;
      set
      {
        if (this._progressoAtual == value)
          return;
        this._progressoAtual = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (Progresso)));
      }
    }

    public bool AvisoPeriodoParcial
    {
      get => this._avisoPeriodoParcial;
      set
      {
        if (this._avisoPeriodoParcial == value)
          return;
        this._avisoPeriodoParcial = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (AvisoPeriodoParcial)));
      }
    }

    public string? NomePeriodoParcial
    {
      get => this._nomePeriodoParcial;
      set
      {
        if (string.Equals(this._nomePeriodoParcial, value, StringComparison.Ordinal))
          return;
        this._nomePeriodoParcial = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (NomePeriodoParcial)));
      }
    }

    public DataGridClipboardCopyMode TipoCopiaDatagrid
    {
      get => this._tipoCopiaDatagrid;
      set
      {
        if (this._tipoCopiaDatagrid == value)
          return;
        this._tipoCopiaDatagrid = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (TipoCopiaDatagrid)));
      }
    }

    public eModulo TipoModulo => eModulo.EvolucaoDeVendas;

    public string Nome => "Evolução de Vendas";

    public ImageSource Icone
    {
      // FindResource searches this control's resources and up through its ancestors and the
      // application, and throws if the key is not found anywhere.
      get => (ImageSource) this.FindResource("IconeMenuEvolucaoDeVendas");
    }

    /// <summary>
    /// Fixed capabilities reported to the host: filters and date selection are allowed, free-text
    /// search (PermiteBusca) is not.
    /// </summary>
    public bool PermiteFiltros => true;

    public bool TelaCheia
    {
      get => this._telaCheia;
      set
      {
        if (this._telaCheia == value)
          return;
        this._telaCheia = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (TelaCheia)));
      }
    }

    public bool EstaProcessando
    {
      get => this._estaProcessando;
      set
      {
        if (this._estaProcessando == value)
          return;
        this._estaProcessando = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (EstaProcessando)));
      }
    }

    public bool PermiteBusca => false;

    public bool PermiteData => true;

    public bool TelaGrande
    {
      get => this._telaGrande;
      set
      {
        if (this._telaGrande == value)
          return;
        this._telaGrande = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (TelaGrande)));
      }
    }

    public bool PossuiResultado
    {
      get
      {
        Database? virtualDatabase = this.VirtualDatabase;
        // A missing database counts as having results; only an assigned database with no Venda
        // rows yields false, and the VirtualDatabase setter raises this name when the database
        // changes.
        return virtualDatabase == null || virtualDatabase.Vendas.Any<Venda>();
      }
    }

    public double LarguraMinimaTelaGrande
    {
      get => this._larguraMinimaTelaGrande;
      set
      {
        if (this._larguraMinimaTelaGrande == value)
          return;
        this._larguraMinimaTelaGrande = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (LarguraMinimaTelaGrande)));
      }
    }

    public bool GraficoVisivel
    {
      get => this._graficoVisivel;
      private set
      {
        if (this._graficoVisivel == value)
          return;
        this._graficoVisivel = value;
        // SeparadorVisivel is derived from this and RelatorioVisivel, so both setters must raise
        // it alongside their own name.
        this.OnPropertyChanged(new PropertyChangedEventArgs("SeparadorVisivel"));
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (GraficoVisivel)));
      }
    }

    public bool RelatorioVisivel
    {
      get => this._relatorioVisivel;
      private set
      {
        if (this._relatorioVisivel == value)
          return;
        this._relatorioVisivel = value;
        this.OnPropertyChanged(new PropertyChangedEventArgs("SeparadorVisivel"));
        this.OnPropertyChanged(new PropertyChangedEventArgs(nameof (RelatorioVisivel)));
      }
    }

    /// <summary>
    /// True only while both the chart and the report are visible.
    /// </summary>
    public bool SeparadorVisivel => this.GraficoVisivel && this.RelatorioVisivel;

    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;

    public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;

    public event PropertyChangedEventHandler? PropertyChanged;

    public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;

    public async void OnTipoPeriodoChanged()
    {
      try
      {
        // Runs before the processing check, so chart clicks follow the period type even when the
        // reload is skipped. Clicking is disabled only for days, which have no finer period.
        this.PermiteClicarGrafico = this.TipoPeriodo != eTipoSelecao.Dia;
        // While another load is running the reload and the preference save are both skipped, so
        // this change is not applied by this method until something triggers another load.
        if (this.EstaProcessando)
          return;
        // Preferences are saved only after Atualiza finishes without throwing; any exception skips
        // the save and goes to the handler below, which logs it and shows a message box, so
        // nothing escapes this async void method.
        await this.Atualiza();
        this.SalvaPreferencias();
      }
      catch (Exception ex)
      {
        Serilog.Log.Error(ex, "[Evolução de Vendas]: Erro");
        MessageBox.Show("Houve um erro ao carregar a evolução. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Hand);
      }
    }

    public async void OnTipoValorChanged()
    {
      try
      {
        // Same guard as for the period type: a change made during processing neither reloads, nor
        // is reported to the recommendations manager, nor is saved.
        if (this.EstaProcessando)
          return;
        // The order matters: the value type is reported as used and preferences are saved only
        // after the reload completes, so a failing reload records neither.
        await this.Atualiza();
        TiposRecomendacoesManager? recomendacoesManager = this._tiposRecomendacao;
        if (recomendacoesManager != null)
          recomendacoesManager.IniciaUsoTipo(this.TipoValor);
        this.SalvaPreferencias();
      }
      catch (Exception ex)
      {
        Serilog.Log.Error(ex, "[Evolução de Vendas]: Erro");
        MessageBox.Show("Houve um erro ao carregar a evolução. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Hand);
      }
    }
  }
}
