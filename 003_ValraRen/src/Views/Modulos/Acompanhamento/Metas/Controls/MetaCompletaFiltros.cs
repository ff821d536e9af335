/*
 * Shows a goal broken down by filter entries, with a summary sentence, grid column totals and
 * sharing actions. When the DataContext becomes a MetaAndamentoValorFiltro with a non-null filter
 * list, Controle_DataContextChanged builds the description, the five column headers and the share
 * name, and each is raised through PropertyChanged for bindings. The button handlers instead read
 * the context as MetaAndamento and turn clicks into delete, edit, full-screen and close events.
 * Export goes through CreateExcelFile, which writes grid rows built from the goal's filters to an
 * Excel file, and through CopiarConteudo, which calls Copiar on the grid.
 */
using System;
using System.ComponentModel;
using System.Reflection.Emit;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Controls.PopupCompartilhamento;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Controls;

public partial class MetaCompletaFiltros : UserControl, global::Views.Modulos.Acompanhamento.Metas.Controls.IMetaCompletaControl, INotifyPropertyChanged
{
    private bool _ehPopup;
    /// <summary>
    /// Being readonly, this can only be assigned through the init accessor, and the constructor
    /// sets it once from the session user.
    /// </summary>
    private readonly bool _permiteCompartilhar;
    private string _nomeModuloCompartilhamento = null!;
    private ColunaTotal? colunaEntidade;
    private ColunaTotal? colunaRealizado;
    private ColunaTotal? colunaPercentualRealizado;
    private ColunaTotal? colunaMeta;
    private ColunaTotal? colunaStatus;
    private string descricao = null!;


    public bool EhPopup
    {
        get => _ehPopup;
        set
        {
            if (_ehPopup == value)
            {
                return;
            }

            _ehPopup = value;
            OnPropertyChanged(nameof(EhPopup));
        }
    }

    public bool PermiteCompartilhar
    {
        get => _permiteCompartilhar;
        private init
        {
            if (_permiteCompartilhar == value)
            {
                return;
            }

            _permiteCompartilhar = value;
            OnPropertyChanged(nameof(PermiteCompartilhar));
        }
    }

    /// <summary>
    /// Hands the private SaveExcelFile out as a delegate, so a caller supplies only the destination
    /// path and awaits the export.
    /// </summary>
    public Func<string, Task> CreateExcelFile => SaveExcelFile;

    /// <summary>
    /// Each read returns a new lambda, which reaches DataGridControl only when it is invoked, not
    /// when the property is read.
    /// </summary>
    public Action CopiarConteudo => () => DataGridControl.Copiar();

    public string NomeModuloCompartilhamento
    {
        get => _nomeModuloCompartilhamento;
        private set
        {
            if (string.Equals(_nomeModuloCompartilhamento, value, StringComparison.Ordinal))
            {
                return;
            }

            _nomeModuloCompartilhamento = value;
            OnPropertyChanged(nameof(NomeModuloCompartilhamento));
        }
    }

    public ColunaTotal? ColunaEntidade
    {
        get => colunaEntidade;
        private set
        {
            if (Equals(colunaEntidade, value))
            {
                return;
            }

            colunaEntidade = value;
            OnPropertyChanged(nameof(ColunaEntidade));
        }
    }

    public ColunaTotal? ColunaRealizado
    {
        get => colunaRealizado;
        private set
        {
            if (Equals(colunaRealizado, value))
            {
                return;
            }

            colunaRealizado = value;
            OnPropertyChanged(nameof(ColunaRealizado));
        }
    }

    public ColunaTotal? ColunaPercentualRealizado
    {
        get => colunaPercentualRealizado;
        private set
        {
            if (Equals(colunaPercentualRealizado, value))
            {
                return;
            }

            colunaPercentualRealizado = value;
            OnPropertyChanged(nameof(ColunaPercentualRealizado));
        }
    }

    public ColunaTotal? ColunaMeta
    {
        get => colunaMeta;
        private set
        {
            if (Equals(colunaMeta, value))
            {
                return;
            }

            colunaMeta = value;
            OnPropertyChanged(nameof(ColunaMeta));
        }
    }

    public ColunaTotal? ColunaStatus
    {
        get => colunaStatus;
        private set
        {
            if (Equals(colunaStatus, value))
            {
                return;
            }

            colunaStatus = value;
            OnPropertyChanged(nameof(ColunaStatus));
        }
    }

    public string Descricao
    {
        get => descricao;
        private set
        {
            if (string.Equals(descricao, value, StringComparison.Ordinal))
            {
                return;
            }

            descricao = value;
            OnPropertyChanged(nameof(Descricao));
        }
    }

    public event EventHandler<MetaExcluidaEventArgs>? MetaExcluida;
    public event EventHandler<MetaEditarEventArgs>? MetaEditar;
    public event EventHandler<MetaTelaCheiaEventArgs>? TelaCheia;

    public new event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler? PopupFechado;


    public MetaCompletaFiltros()
    {
        InitializeComponent();
        // A missing session user counts as allowed, and otherwise the user's PermiteExportar flag
        // decides.
        PermiteCompartilhar = SessionSettings.Usuario == null || SessionSettings.Usuario.PermiteExportar;
    }


    private void BotaoExcluir_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not MetaAndamento andamento)
        {
            return;
        }

        MetaExcluida?.Invoke(this, new MetaExcluidaEventArgs(andamento.ID));
    }

    private void CarregaDescricao(MetaAndamentoValorFiltro metaAndamento)
    {
        // Returns without touching Descricao, so the previous description stays in place when the
        // filter list is absent.
        if (metaAndamento == null || metaAndamento.Filtros == null)
        {
            return;
        }

        var quantidadeFiltrosAtingido = metaAndamento.FiltrosMetaAtingida;
        int qtdeFiltros = metaAndamento.Filtros!.Count;

        // Exactly one reached filter takes the singular wording, and every other count, zero
        // included, takes the plural. For example, 3 reached out of 5 filters gives "3 de 5 "
        // followed by the lower-cased plural description and "atingiram suas metas de vendas".
        Descricao = quantidadeFiltrosAtingido == 1
            ? $"1 de {qtdeFiltros} {metaAndamento.TipoColunaFiltro.DescricaoSingular.ToLower()} atingiu sua meta de vendas"
            : $"{quantidadeFiltrosAtingido} de {qtdeFiltros} {metaAndamento.TipoColunaFiltro.DescricaoPlural.ToLower()} atingiram suas metas de vendas";
    }

    private void IniciaColunas(MetaAndamentoValorFiltro metaAndamento)
    {
        // A null filter list counts as zero, which then picks the plural label.
        int quantidadeFiltros = metaAndamento.Filtros?.Count ?? 0;

        string nomeColunaSingular = metaAndamento.TipoColunaFiltro.DescricaoSingular;
        // The header keeps the singular description as written, while the total text pairs the
        // count with the lower-cased form. For example, 1 filter gives "1 " plus the singular, and
        // 4 filters give "4 " plus the plural.
        string nomeColunaFormatado = $"{quantidadeFiltros} {(quantidadeFiltros == 1 ? nomeColunaSingular.ToLower() : metaAndamento.TipoColunaFiltro.DescricaoPlural.ToLower())}";

        ColunaEntidade = new ColunaTotal(nomeColunaSingular, nomeColunaFormatado);
        // The value columns start with empty total text, and only the entity column carries a
        // count.
        ColunaRealizado = new ColunaTotal("Realizado", "", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
        ColunaPercentualRealizado = new ColunaTotal("% Realizado", "", eEstiloTotalColuna.Texto, eCorDestaque.Valor);
        ColunaMeta = new ColunaTotal("Meta", "", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
        ColunaStatus = new ColunaTotal("Status", "");
    }

    private void Controle_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        if (DataContext == null)
        {
            return;
        }

        // Any other context type, or a missing filter list, leaves the current description,
        // columns and share name unchanged.
        if (DataContext is not MetaAndamentoValorFiltro metaAndamento || metaAndamento.Filtros == null)
        {
            return;
        }

        // The description and columns are rebuilt on every qualifying context change, replacing
        // the previous values.
        CarregaDescricao(metaAndamento);
        IniciaColunas(metaAndamento);

        // The share name quotes the goal name, so a goal named Loja Centro yields Meta "Loja
        // Centro".
        NomeModuloCompartilhamento = metaAndamento == null
            ? "Meta"
            : $"Meta \"{metaAndamento.Nome}\"";
    }

    private void BotaoFechar_MouseDown(object sender, MouseButtonEventArgs e)
    {
        // Forwards the close button and its mouse arguments as sender and args, rather than this
        // control.
        PopupFechado?.Invoke(sender, e);
    }

    private void BotaoEditar_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not MetaAndamento andamento)
        {
            return;
        }

        MetaEditar?.Invoke(this, new MetaEditarEventArgs(andamento));
    }

    private void BotaoTelaCheia_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not MetaAndamento andamento)
        {
            return;
        }

        TelaCheia?.Invoke(this, new MetaTelaCheiaEventArgs(andamento));
    }

    private async Task SaveExcelFile(string caminho)
    {
        // Throws ArgumentNullException when the grid field is null. Otherwise, a context that is
        // not a MetaAndamento or that has no filters ends the export without writing a file.
        ArgumentNullException.ThrowIfNull(DataGridControl, nameof(DataGridControl));
        if (DataContext is not MetaAndamento andamento)
        {
            return;
        }
        if (andamento.Filtros == null)
        {
            return;
        }

        // The grid turns the filter list into a table, which is disposed when the method finishes,
        // after the save has been awaited.
        using var dataTable = DataGridControl.ToDataTable(andamento.Filtros);

        await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
    }

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
