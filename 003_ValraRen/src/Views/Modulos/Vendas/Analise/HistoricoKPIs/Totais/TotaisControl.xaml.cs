/*
 * Shows the total of the selected element and up to three averages (per month, per year and per
 * client) in a WPF user control. Assigning TotaisOptions fires OnParametrosChanged, which calls
 * Atualiza. Atualiza copies the title, brush and icon from the selected element and formats the
 * total and its help text. It then decides, for each average, whether to compute it through
 * CalculadoraKPI or hide it. Each display property has a private setter that raises
 * PropertyChanged only on change, so the XAML bindings update after each refresh. The listing
 * button raises ValorTotalClicado only when the element allows data filtering.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Cyreren.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.Totais;

public partial class TotaisControl : UserControl, INotifyPropertyChanged {
    /// <summary>
    /// The default is null, with OnParametrosChanged as the callback. WPF calls it only when the
    /// property's value changes, so changing members inside the same TotaisParams instance does not
    /// refresh the control until a new instance is assigned.
    /// </summary>
    public static readonly DependencyProperty TotaisOptionsProperty = DependencyProperty.Register(
        nameof(TotaisOptions),
        typeof(TotaisParams),
        typeof(TotaisControl),
        new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnParametrosChanged));

    public TotaisParams TotaisOptions {
        get => (TotaisParams)GetValue(TotaisOptionsProperty);
        set => SetValue(TotaisOptionsProperty, value);
    }

    /// <summary>
    /// Raised from BotaoListagem_Click so the host can react to a click on the total; subscribers
    /// receive EventArgs.Empty.
    /// </summary>
    public event EventHandler ValorTotalClicado;

    /// <summary>
    /// This is separate from the dependency property system: the computed display properties below
    /// are plain CLR properties and notify their bindings through this event.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged;

    public string Titulo {
        get => _titulo;
        // The setter is private: only Atualiza writes the display properties, and it takes their
        // values from TotaisOptions.
        private set {
            if (string.Equals(_titulo, value, StringComparison.Ordinal)) {
                return;
            }

            _titulo = value;
            OnPropertyChanged();
        }
    }

    public Brush Cor {
        get => _cor;
        private set {
            if (Equals(_cor, value)) {
                return;
            }

            _cor = value;
            OnPropertyChanged();
        }
    }

    public ImageSource Icone {
        get => _icone;
        private set {
            if (Equals(_icone, value)) {
                return;
            }

            _icone = value;
            OnPropertyChanged();
        }
    }

    public double ValorTotal {
        get => _valorTotal;
        private set {
            // The comparison of doubles is exact, so any difference, however small, notifies.
            if (_valorTotal == value) {
                return;
            }

            _valorTotal = value;
            OnPropertyChanged();
        }
    }

    public string ValorTotalFormatado {
        get => _valorTotalFormatado;
        private set {
            if (string.Equals(_valorTotalFormatado, value, StringComparison.Ordinal)) {
                return;
            }

            _valorTotalFormatado = value;
            OnPropertyChanged();
        }
    }

    public string MediaMensalFormatada {
        get => _mediaMensalFormatada;
        private set {
            if (string.Equals(_mediaMensalFormatada, value, StringComparison.Ordinal)) {
                return;
            }

            _mediaMensalFormatada = value;
            OnPropertyChanged();
        }
    }

    public string MediaAnualFormatada {
        get => _mediaAnualFormatada;
        private set {
            if (string.Equals(_mediaAnualFormatada, value, StringComparison.Ordinal)) {
                return;
            }

            _mediaAnualFormatada = value;
            OnPropertyChanged();
        }
    }

    public string MediaPorClienteFormatada {
        get => _mediaPorClienteFormatada;
        private set {
            if (string.Equals(_mediaPorClienteFormatada, value, StringComparison.Ordinal)) {
                return;
            }

            _mediaPorClienteFormatada = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The three visibility flags start false, so every average stays hidden until Atualiza shows
    /// it.
    /// </summary>
    public bool MediaMensalVisivel {
        get => _mediaMensalVisivel;
        private set {
            if (_mediaMensalVisivel == value) {
                return;
            }

            _mediaMensalVisivel = value;
            OnPropertyChanged();
        }
    }

    public bool MediaAnualVisivel {
        get => _mediaAnualVisivel;
        private set {
            if (_mediaAnualVisivel == value) {
                return;
            }

            _mediaAnualVisivel = value;
            OnPropertyChanged();
        }
    }

    public bool MediaPorClienteVisivel {
        get => _mediaPorClienteVisivel;
        private set {
            if (_mediaPorClienteVisivel == value) {
                return;
            }

            _mediaPorClienteVisivel = value;
            OnPropertyChanged();
        }
    }

    public bool PossuiLinkListagemTotal {
        get => _possuiLinkListagemTotal;
        private set {
            if (_possuiLinkListagemTotal == value) {
                return;
            }

            _possuiLinkListagemTotal = value;
            OnPropertyChanged();
        }
    }

    public string AjudaTotal {
        get => _ajudaTotal;
        private set {
            if (string.Equals(_ajudaTotal, value, StringComparison.Ordinal)) {
                return;
            }

            _ajudaTotal = value;
            OnPropertyChanged();
        }
    }

    public string AjudaMediaMensal {
        get => _ajudaMediaMensal;
        private set {
            if (string.Equals(_ajudaMediaMensal, value, StringComparison.Ordinal)) {
                return;
            }

            _ajudaMediaMensal = value;
            OnPropertyChanged();
        }
    }

    public string AjudaMediaAnual {
        get => _ajudaMediaAnual;
        private set {
            if (string.Equals(_ajudaMediaAnual, value, StringComparison.Ordinal)) {
                return;
            }

            _ajudaMediaAnual = value;
            OnPropertyChanged();
        }
    }

    public string AjudaMediaCliente {
        get => _ajudaMediaCliente;
        private set {
            if (string.Equals(_ajudaMediaCliente, value, StringComparison.Ordinal)) {
                return;
            }

            _ajudaMediaCliente = value;
            OnPropertyChanged();
        }
    }

    private string _titulo = string.Empty;
    private Brush _cor = Brushes.Transparent;
    private ImageSource _icone;
    private double _valorTotal;
    private string _valorTotalFormatado = string.Empty;
    private string _mediaMensalFormatada = string.Empty;
    private string _mediaAnualFormatada = string.Empty;
    private string _mediaPorClienteFormatada = string.Empty;
    private bool _mediaMensalVisivel;
    private bool _mediaAnualVisivel;
    private bool _mediaPorClienteVisivel;
    private bool _possuiLinkListagemTotal;
    private string _ajudaTotal = string.Empty;
    private string _ajudaMediaMensal = string.Empty;
    private string _ajudaMediaAnual = string.Empty;
    private string _ajudaMediaCliente = string.Empty;

    public TotaisControl() {
        InitializeComponent();
    }

    private void Atualiza() {
        // The monthly average is hidden for the KPIClientes, KPIPeriodo and KPIVendas categories.
        // It is also hidden when DiasAte counts fewer than 30 days in the selected range, so a
        // range of 20 days hides it. When it is hidden, the last formatted text and help stay in
        // their properties and are only made invisible.
        void CarregaMediaMensal(IElemento elemento, ValraRen.VirtualDatabase.DataModel.Database virtualDatabase) {
            if (elemento.CategoriaElemento is eCategoriaElemento.KPIClientes or eCategoriaElemento.KPIPeriodo or eCategoriaElemento.KPIVendas) {
                MediaMensalVisivel = false;
                return;
            }

            if (virtualDatabase.DataInicialSelecionada.DiasAte(virtualDatabase.DataFinalSelecionada) < 30) {
                MediaMensalVisivel = false;
                return;
            }

            var valorTotal = CalculadoraKPI.GetMediaPorMes(elemento, virtualDatabase);

            MediaMensalFormatada = elemento.FormatoTotal(valorTotal);
            AjudaMediaMensal = elemento.GetAjudaMediaPorPeriodo(valorTotal, "mês");

            MediaMensalVisivel = true;
        }

        // The same rules as the monthly average apply, with a 365-day minimum. So a range of 200
        // days shows the monthly average but not the yearly one.
        void CarregaMediaAnual(IElemento elemento, ValraRen.VirtualDatabase.DataModel.Database virtualDatabase) {
            if (elemento.CategoriaElemento is eCategoriaElemento.KPIClientes or eCategoriaElemento.KPIPeriodo or eCategoriaElemento.KPIVendas) {
                MediaAnualVisivel = false;
                return;
            }

            if (virtualDatabase.DataInicialSelecionada.DiasAte(virtualDatabase.DataFinalSelecionada) < 365) {
                MediaAnualVisivel = false;
                return;
            }

            var valorTotal = CalculadoraKPI.GetMediaPorAno(elemento, virtualDatabase);

            MediaAnualFormatada = elemento.FormatoTotal(valorTotal);
            AjudaMediaAnual = elemento.GetAjudaMediaPorPeriodo(valorTotal, "ano");

            MediaAnualVisivel = true;
        }

        void CarregaMediaPorCliente(IElemento elemento, ValraRen.VirtualDatabase.DataModel.Database virtualDatabase) {
            // Despite the name, elements of these categories hide the per-client average unless
            // their type is one of the three in tiposExcecao. Categories outside the list always
            // show it. For example, a Cliente element of type ValorMedioMes shows it, and a
            // Cliente element of any other type hides it.
            eCategoriaElemento[] categoriasPermitidas = { eCategoriaElemento.Cliente, eCategoriaElemento.CaracteristicaDeCliente, eCategoriaElemento.KPIClientes, eCategoriaElemento.KPIPeriodo, eCategoriaElemento.KPIVendas };
            eTipoSelecao[] tiposExcecao = { eTipoSelecao.ValorMedioDiaSemana, eTipoSelecao.ValorMedioMes, eTipoSelecao.PedidosPorDiaDaSemana };

            if (categoriasPermitidas.Contains(elemento.CategoriaElemento) && !tiposExcecao.Contains(elemento.TipoElemento)) {
                MediaPorClienteVisivel = false;
                return;
            }

            var valorTotal = CalculadoraKPI.GetMediaPorCliente(elemento, virtualDatabase);

            MediaPorClienteFormatada = elemento.FormatoTotal(valorTotal);
            MediaPorClienteVisivel = true;
            AjudaMediaCliente = elemento.GetAjudaMediaPorCliente(valorTotal);
        }

        // With no options nothing is recalculated, so clearing TotaisOptions leaves the previous
        // values on screen.
        if (TotaisOptions == null) {
            return;
        }

        // ElementoSelecionado is dereferenced without a check, so TotaisOptions must carry a
        // selected element.
        Titulo = TotaisOptions.ElementoSelecionado.NomePlural;
        Cor = TotaisOptions.ElementoSelecionado.Cor;
        Icone = TotaisOptions.ElementoSelecionado.Icone;

        // ValorTotal is stored first because the formatting and help lines below read the
        // property, not TotaisOptions directly.
        ValorTotal = TotaisOptions.ValorTotal;
        ValorTotalFormatado = TotaisOptions.ElementoSelecionado.FormatoTotal(ValorTotal);
        AjudaTotal = TotaisOptions.ElementoSelecionado.GetAjudaTotal(ValorTotal);

        // This flag drives the guard in BotaoListagem_Click as well as any binding to the link.
        PossuiLinkListagemTotal = TotaisOptions.ElementoSelecionado.PermiteFiltroDados;

        // The three averages are independent of each other, and each one sets its own visibility
        // flag.
        CarregaMediaMensal(TotaisOptions.ElementoSelecionado, TotaisOptions.VirtualDatabase);
        CarregaMediaAnual(TotaisOptions.ElementoSelecionado, TotaisOptions.VirtualDatabase);
        CarregaMediaPorCliente(TotaisOptions.ElementoSelecionado, TotaisOptions.VirtualDatabase);
    }

    /// <summary>
    /// The method is static because dependency property callbacks are registered once per type. The
    /// pattern check routes the change to the instance that owns the property.
    /// </summary>
    private static void OnParametrosChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e) {
        if (dependencyObject is not TotaisControl control) {
            return;
        }

        control.Atualiza();
    }

    private void BotaoListagem_Click(object sender, RoutedEventArgs e) {
        // Even if the button is reachable, the event is not raised for elements that do not permit
        // data filtering.
        if (!PossuiLinkListagemTotal) {
            return;
        }

        ValorTotalClicado?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// CallerMemberName supplies the calling property's name, so setters call this without
    /// arguments.
    /// </summary>
    protected void OnPropertyChanged([CallerMemberName] string propertyName = null) {
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    /// <summary>
    /// This is virtual so a derived control can intercept every notification in one place.
    /// </summary>
    protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs) {
        PropertyChanged?.Invoke(this, eventArgs);
    }
}
