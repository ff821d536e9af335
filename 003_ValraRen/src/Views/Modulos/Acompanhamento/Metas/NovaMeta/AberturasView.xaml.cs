/*
 * Serves as the wizard step that asks how many client openings a new meta targets. The typed text
 * is kept in Quantidade and written back to the shared MetaCreateRequest as Aberturas. The
 * constructor seeds the text from the current Aberturas value, and BotaoAvancarHabilitado is
 * re-announced whenever the text changes. Advancing parses and stores the value, then raises
 * ProximaEtapaInvocada; going back stores it only if it parses, then raises EtapaAnteriorInvocada.
 * On load the step builds a reference sentence from the same period one year earlier.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Helpers.Extensions;
using ValraRen.Services;
using ValraRen.Services.MetaServices;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta;

/// <summary>
/// Interaction logic for AberturasView.xaml.
/// </summary>
public partial class AberturasView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
{
    private MetaCreateRequest _meta;
    private Database _virtualDatabase;
    private string? _quantidade;
    private string? _descricaoAnoPassado;

    /// <summary>
    /// Initializes a new instance of the <see cref="AberturasView"/> class.
    /// </summary>
    /// <param name="meta">Meta.</param>
    public AberturasView(MetaCreateRequest meta, Database virtualDatabase)
    {
        ArgumentNullExceptionExtensions.ThrowIfNull(meta, virtualDatabase);

        _meta        = meta;
        _virtualDatabase = virtualDatabase;

        // Set before InitializeComponent so the value is already in place when the controls are
        // built; no handler is attached yet, so the notifications raised here reach no one.
        Quantidade = _meta.Aberturas.ToString();

        InitializeComponent();
    }

    #region IEtapaNovaMeta Members

    /// <summary>
    /// Ocorre quando a etapa seguinte é invocada.
    /// </summary>
    public event EventHandler? ProximaEtapaInvocada;

    /// <summary>
    /// Ocorre quando a etapa anterior é invocada.
    /// </summary>
    public event EventHandler? EtapaAnteriorInvocada;

    /// <summary>
    /// Obtém a etapa que a View representa.
    /// </summary>
    public eEtapa Etapa => eEtapa.Aberturas;

    #endregion

    #region INotifyPropertyChanged Members

    public event PropertyChangedEventHandler? PropertyChanged;

    protected void OnPropertyChanged([CallerMemberName] string? nomePropriedade = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nomePropriedade));
    }

    #endregion

    #region Propriedades

    public string Quantidade
    {
        get => _quantidade!;
        set
        {
            if (string.Equals(_quantidade, value, StringComparison.Ordinal)) return;
            _quantidade = value;
            // The enabled state is derived from this text, so it is announced as changed too.
            OnPropertyChanged(nameof(BotaoAvancarHabilitado));
            OnPropertyChanged();
        }
    }

    public string DescricaoAnoPassado
    {
        get => _descricaoAnoPassado!;
        private set
        {
            if (string.Equals(_descricaoAnoPassado, value, StringComparison.Ordinal)) return;
            _descricaoAnoPassado = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The &amp;&amp; order matters: text that does not parse, such as "abc", stops before
    /// Convert.ToInt32, which would throw on it. "0" and "-3" parse but give false, and "12" gives
    /// true.
    /// </summary>
    public bool BotaoAvancarHabilitado => !string.IsNullOrWhiteSpace(Quantidade) && int.TryParse(Quantidade, out var _) && Convert.ToInt32(Quantidade) > 0;

    #endregion

    #region Eventos de interface

    /// <summary>
    /// Invocado quando o botão avançar é clicado.
    /// </summary>
    private void BotaoAvancar_Click(object sender, RoutedEventArgs e)
    {
        AtualizarMeta();
        ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// Atualiza a meta com o valor da interface.
    /// </summary>
    private void AtualizarMeta()
    {
        // A non-numeric value makes this throw rather than leave Aberturas unchanged.
        if (!int.TryParse(Quantidade, out var quantidade))
        {
            throw new Exception("Erro ao atualizar meta, quantidade inválida.");
        }

        _meta.Aberturas = quantidade;
    }

    /// <summary>
    /// Invocado quando o botão voltar é clicado.
    /// </summary>
    private void BotaoVoltar_Click(object sender, RoutedEventArgs e)
    {
        // On the way back, unparseable text is dropped instead of throwing, which leaves Aberturas
        // at its previous value.
        if (int.TryParse(Quantidade, out _)) AtualizarMeta();
        EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        ValorTextBox.Focus();

        CarregaQuantidadeAnoPassado();
        
        void CarregaQuantidadeAnoPassado()
        {
            // AddYears(-1) moves a 29 February start to 28 February, so the shifted period can
            // differ by a day.
            var inicioAnoPassado = this._meta.DataInicio.AddYears(-1);
            var fimAnoPassado    = this._meta.DataFim.AddYears(-1);

            // A shifted period longer than 365 days, as measured by DiasAte, gets an empty
            // description, and no count is run.
            if (inicioAnoPassado.DiasAte(fimAnoPassado) > 365) { DescricaoAnoPassado = ""; return; }

            var textoPeriodo = $"{inicioAnoPassado.ToShortDateString()} à {fimAnoPassado.ToShortDateString()}";

            // Filters are ignored for this count, and whether returns are ignored follows the
            // DesconsiderarDevolucoes preference.
            var clientesAbertos = AtividadeService.ClientesAbertos(this._virtualDatabase, new Periodo(inicioAnoPassado, fimAnoPassado), new AtividadeService.ClientesAbertosOptions
            {
                IgnorarFiltros = true,
                IgnorarDevolucoes = Preferencias.GetPreferencias().DesconsiderarDevolucoes
            }).Count();

            // A count of 1 uses the singular sentence; any other count, including 0, uses the
            // plural, e.g. "foram abertos 3 clientes".
            this.DescricaoAnoPassado = $"Como referência, de {textoPeriodo} {(clientesAbertos == 1 ? "foi aberto 1 cliente" : $"foram abertos {clientesAbertos} clientes")}.";
        }
    }

    #endregion
}
