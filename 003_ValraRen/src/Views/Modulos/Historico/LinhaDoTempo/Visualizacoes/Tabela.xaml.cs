/*
 * Builds a DataTable from the detailed evolution rows and serves it to the grid, the search box,
 * export and copy. AtualizaTabelaAsync must run first, because until it sets _tabela and
 * _tipoEntidade the search, export and selection methods return without effect. Search and export
 * share the table's DefaultView, so an export holds only the rows the current search leaves.
 */
using System.Data;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Historico.LinhaDoTempo.Visualizacoes;

/// <summary>
/// The table of the detailed evolution: one row per entity, its total, average and one column per
/// period (RepositorioLinhaDoTempo.GetDataTableAsync). Selected rows become quick filters on the
/// entity; the search narrows the rows by name.
/// </summary>
public partial class Tabela : UserControl
{
    private DataTable? _tabela;
    private eTipo? _tipoEntidade;

    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;

    public Tabela()
    {
        InitializeComponent();
    }

    public async Task AtualizaTabelaAsync(List<ElementoEvolucaoDetalhada> linhas, IList<PeriodoCalendario> periodos, Database database, eTipoSelecao tipoValor, eTipoSelecao tipoExibir, IProgress<double> progresso)
    {
        // This is taken from the element for tipoExibir before the table is built. When that
        // element has no TipoBanco, row selections raise no filters.
        _tipoEntidade = ElementoFactory.GetElemento(tipoExibir, database).TipoBanco;
        var tipoEvolucao = Preferencias.GetPreferencias().Evolucao_LinhaDoTempo_TipoEvolucao;
        _tabela = await RepositorioLinhaDoTempo.GetDataTableAsync(linhas, periodos, tipoValor, tipoEvolucao, progresso);
        dataGrid.ItemsSource = _tabela.DefaultView;
    }

    public void Busca(string termo)
    {
        if (_tabela == null)
            return;

        // Single quotes are doubled so the term cannot end the string early. [ is escaped first,
        // so the brackets added afterwards for % and * are not escaped again, and those characters
        // then match themselves rather than acting as wildcards. For example, 50% becomes
        // '%50[%]%'. A blank term clears the filter.
        _tabela.DefaultView.RowFilter = string.IsNullOrWhiteSpace(termo)
            ? string.Empty
            : $"EntidadeNome LIKE '%{termo.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")}%'";
    }

    public async Task SaveExcelFile(string caminho)
    {
        if (_tabela == null)
            return;

        await ExcelHelpers.SaveExcelFileAsync(_tabela.DefaultView.ToTable(), caminho);
    }

    public void CopiarConteudoParaAreaDeTransferencia()
    {
        // Copying needs the cells selected, so all of them are selected for the command and then
        // unselected; any selection the user had is cleared.
        dataGrid.SelectAllCells();
        ApplicationCommands.Copy.Execute(null, dataGrid);
        dataGrid.UnselectAllCells();
    }

    private void DataGrid_AutoGeneratingColumn(object? sender, DataGridAutoGeneratingColumnEventArgs e)
    {
        // The period, difference and growth columns show their captions, not their unique names.
        if (e.PropertyName == "EntidadeID")
            e.Cancel = true;
        else if (e.PropertyName == "EntidadeNome")
            e.Column.Header = "";
        else if (_tabela?.Columns[e.PropertyName] is DataColumn coluna)
            e.Column.Header = coluna.Caption;
    }

    private void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_tipoEntidade is not eTipo tipo)
            return;

        // Each selected row becomes one filter. An empty selection still raises the event, with an
        // empty list.
        var filtros = dataGrid.SelectedItems.OfType<DataRowView>()
            .Select(linha => new Filtro(tipo, (int)linha["EntidadeID"], (string)linha["EntidadeNome"]))
            .ToList();
        FiltrosSelecionadosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
    }
}
