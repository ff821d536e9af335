/*
 * A WPF user control that shows the plural name and icon of the currently chosen selection type
 * and sets PopupAberto to open a selection popup. A click only raises PopupAberto, and an
 * ItemSelecionadoEventArgs handler lowers it again and writes the chosen type into TipoSelecao.
 * Changes to TipoSelecao or VirtualDatabase both run one refresh: it raises SelecaoAlterada, then
 * rebuilds NomeTipoSelecionado and IconeTipoSelecionado through ElementoFactory. The Exibe* flags,
 * TamanhoGrande, NaoExibirTipos and Sugestoes are only stored here and have no logic in this file.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Controls.PopupSelecao;

public partial class BotaoSelecao : UserControl, INotifyPropertyChanged
{
    #region Construtor

    public BotaoSelecao()
    {
        InitializeComponent();
    }

    #endregion

    #region Métodos

    /// <summary>
    /// Shared refresh for both dependency-property callbacks, so the displayed name and icon always
    /// follow the latest type and database pair.
    /// </summary>
    private void TipoSelecaoAlterado()
    {
        // Raised before the guard and before the name and icon change, so handlers run even with
        // no database and still read the previous NomeTipoSelecionado and IconeTipoSelecionado.
        SelecaoAlterada?.Invoke(this, EventArgs.Empty);

        // The short-circuit order matters: Tipos is checked for null before Any() is called. A
        // null database, null Tipos or empty Tipos all clear the display to an empty name and no
        // icon.
        if (VirtualDatabase is null || VirtualDatabase.Tipos is null || !VirtualDatabase.Tipos.Any())
        {
            NomeTipoSelecionado = "";
            IconeTipoSelecionado = null;
            return;
        }
        
        // The element is looked up from the current type and database together, which is why a
        // change to either property runs this refresh.
        var elemento = ElementoFactory.GetElemento(this.TipoSelecao, this.VirtualDatabase);
        NomeTipoSelecionado = elemento.NomePlural;
        IconeTipoSelecionado = elemento.Icone;
    }

    /// <summary>
    /// Only turns the popup on; clicking while it is already open leaves it open.
    /// </summary>
    private void Botao_Click(object sender, RoutedEventArgs e)
    {
        if(this.PopupAberto == false)
            this.PopupAberto = true;
    }

    /// <summary>
    /// Closes the popup first, then stores the choice. The dependency-property callback runs only
    /// when the value really changes, so picking the type already selected closes the popup without
    /// raising SelecaoAlterada.
    /// </summary>
    private void ControleSelecaoRelatorio_ItemSelecionadoEvent(object? sender, ItemSelecionadoEventArgs e)
    {
        this.PopupAberto = false;
        this.TipoSelecao = e.TipoRelatorioSelecionado;
    }

    #endregion

    #region Propriedades

    public string NomeTipoSelecionado
    {
        get => _nomeTipoSelecionado;
        private set => _nomeTipoSelecionado = value;
    }
    /// <summary>
    /// Null until the first refresh runs, since it has no initializer.
    /// </summary>
    private string _nomeTipoSelecionado;

    public ImageSource IconeTipoSelecionado
    {
        get => _iconeTipoSelecionado;
        private set => _iconeTipoSelecionado = value;
    }
    private ImageSource _iconeTipoSelecionado;

    public bool PopupAberto
    {
        get => _popupAberto;
        set => _popupAberto = value;
    }
    private bool _popupAberto = false;

    #endregion

    #region Properiedades de dependencia

    /// <summary>
    /// The default is default(eTipoSelecao). Because the callback fires only on a change, a control
    /// left at that default shows no name or icon until VirtualDatabase is set.
    /// </summary>
    public static readonly DependencyProperty TipoSelecaoProperty = DependencyProperty.Register(nameof(TipoSelecao), typeof(eTipoSelecao), typeof(BotaoSelecao), new FrameworkPropertyMetadata(default(eTipoSelecao), OnTipoSelecaoDPChanged));
    public eTipoSelecao TipoSelecao
    {
        get => (eTipoSelecao)GetValue(TipoSelecaoProperty);
        set => SetValue(TipoSelecaoProperty, value);
    }

    /// <summary>
    /// The 'as' cast with '?.' makes the callback do nothing when the sender is not a BotaoSelecao.
    /// </summary>
    private static void OnTipoSelecaoDPChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) => ((d as BotaoSelecao))?.TipoSelecaoAlterado();

    /// <summary>
    /// Defaults to null, which the refresh treats as no database and clears the display.
    /// </summary>
    public static readonly DependencyProperty VirtualDatabaseProperty = DependencyProperty.Register(nameof(VirtualDatabase), typeof(Database), typeof(BotaoSelecao), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnVirtualDatabaseDPChanged));
    public Database VirtualDatabase
    {
        get => (Database)GetValue(VirtualDatabaseProperty);
        set => SetValue(VirtualDatabaseProperty, value);
    }

    private static void OnVirtualDatabaseDPChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) => ((d as BotaoSelecao))?.TipoSelecaoAlterado();

    /// <summary>
    /// Plain flags kept on the control; nothing in this file reads them.
    /// </summary>
    public bool ExibePeriodos
    {
        get => _exibePeriodos;
        set => _exibePeriodos = value;
    }
    private bool _exibePeriodos = false;

    public bool ExibeCamposCliente
    {
        get => _exibeCamposCliente;
        set => _exibeCamposCliente = value;
    }
    private bool _exibeCamposCliente = false;

    public bool ExibeCamposPedido
    {
        get => _exibeCamposPedido;
        set => _exibeCamposPedido = value;
    }
    private bool _exibeCamposPedido = false;

    public bool ExibeCamposProduto
    {
        get => _exibeCamposProduto;
        set => _exibeCamposProduto = value;
    }
    private bool _exibeCamposProduto = false;

    public bool ExibeValores
    {
        get => _exibeValores;
        set => _exibeValores = value;
    }
    private bool _exibeValores = false;

    public bool ExibeQuantidades
    {
        get => _exibeQuantidades;
        set => _exibeQuantidades = value;
    }
    private bool _exibeQuantidades = false;

    public bool ExibeKPIs
    {
        get => _exibeKPIs;
        set => _exibeKPIs = value;
    }
    private bool _exibeKPIs = false;

    public bool TamanhoGrande
    {
        get => _tamanhoGrande;
        set => _tamanhoGrande = value;
    }
    private bool _tamanhoGrande = false;

    /// <summary>
    /// Registered without a change callback, so assigning or editing this list triggers no refresh
    /// here; the same holds for Sugestoes.
    /// </summary>
    public static readonly DependencyProperty NaoExibirTiposProperty = DependencyProperty.Register(nameof(NaoExibirTipos), typeof(List<eTipoSelecao>), typeof(BotaoSelecao), new FrameworkPropertyMetadata(null));
    public List<eTipoSelecao>? NaoExibirTipos
    {
        get => (List<eTipoSelecao>?)GetValue(NaoExibirTiposProperty);
        set => SetValue(NaoExibirTiposProperty, value);
    }

    public static readonly DependencyProperty SugestoesProperty = DependencyProperty.Register(nameof(Sugestoes), typeof(List<eTipoSelecao>), typeof(BotaoSelecao), new FrameworkPropertyMetadata(null));
    public List<eTipoSelecao>? Sugestoes
    {
        get => (List<eTipoSelecao>?)GetValue(SugestoesProperty);
        set => SetValue(SugestoesProperty, value);
    }

    #endregion

    #region Eventos

    public event PropertyChangedEventHandler? PropertyChanged;

    /// <summary>
    /// Raised on every refresh, including one caused only by a new VirtualDatabase while the type
    /// is unchanged.
    /// </summary>
    public event EventHandler? SelecaoAlterada;

    #endregion
}
