/*
 * Serves as the wizard step where the meta gets its name and notes. The button label reads "Salvar
 * meta" when an existing meta is edited and "Criar meta" otherwise. Nome and Observacoes start
 * from the MetaCreateRequest, and AtualizaMeta copies them back into it before either navigation
 * event is raised, so edits survive going back as well as going forward. Only a name containing
 * non-whitespace text enables the create button.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Services.MetaServices;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta;

/// <summary>
/// Define os campos nome e observações para uma meta.
/// </summary>
public partial class NomeView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
{
    /// <summary>
    /// Meta.
    /// </summary>
    private MetaCreateRequest _meta;
    private string? _nome;
    private string? _observacoes;
    private readonly string? _textoBotaoCriar;

    /// <summary>
    /// Initializes a new instance of the <see cref="NomeView"/> class.
    /// </summary>
    /// <param name="meta">Meta.</param>
    public NomeView(MetaCreateRequest meta, bool metaExistente)
    {
        _meta       = meta;
        // Copied before InitializeComponent so the controls see these values when they are built.
        Nome        = _meta.Nome;
        Observacoes = _meta.Observacoes;

        // An init accessor may be called from the constructor; its change notification has no
        // listener yet.
        TextoBotaoCriar = metaExistente ? "Salvar meta" : "Criar meta";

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
    public eEtapa Etapa => eEtapa.Nome;

    #endregion

    #region INotifyPropertyChanged Members

    public event PropertyChangedEventHandler? PropertyChanged;

    protected void OnPropertyChanged([CallerMemberName] string? nomePropriedade = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nomePropriedade));
    }

    #endregion

    #region Propriedades

    public string Nome
    {
        get => _nome!;
        set
        {
            if (string.Equals(_nome, value, StringComparison.Ordinal)) return;
            _nome = value;
            // BotaoCriarHabilitado depends on Nome, so it is announced alongside it.
            OnPropertyChanged(nameof(BotaoCriarHabilitado));
            OnPropertyChanged();
        }
    }

    public string Observacoes
    {
        get => _observacoes!;
        set
        {
            if (string.Equals(_observacoes, value, StringComparison.Ordinal)) return;
            _observacoes = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// A name of only spaces counts as empty, e.g. "  " gives false while "Vendas" gives true.
    /// </summary>
    public bool BotaoCriarHabilitado => !string.IsNullOrWhiteSpace(Nome);

    public string TextoBotaoCriar
    {
        get => _textoBotaoCriar!;
        init
        {
            if (string.Equals(_textoBotaoCriar, value, StringComparison.Ordinal)) return;
            _textoBotaoCriar = value;
            OnPropertyChanged();
        }
    }

    #endregion

    #region Eventos de interface

    private void AtualizaMeta()
    {
        // No check happens here, so going back can store an empty or whitespace name into the
        // request.
        _meta.Nome        = Nome;
        _meta.Observacoes = Observacoes;
    }

    private void BotaoCriarMeta_Click(object sender, RoutedEventArgs e)
    {
        AtualizaMeta();
        ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
    }

    private void BotaoVoltar_Click(object sender, RoutedEventArgs e)
    {
        // Unlike the openings step, nothing here has to be converted, so going back always saves
        // both fields.
        AtualizaMeta();
        EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        NomeTextBox.Focus();
    }

    #endregion
}
