/*
 * Turns the per-entity, per-period opening counts in Parametros into a DataTable with columns ID,
 * name, total, share and one column per period. It shows that table in a grid through Visao,
 * filtered by name search and sorted by total. Setting Parametros rebuilds the table, then applies
 * a search and reformats the headers with totals over the visible rows. The grid's generated
 * columns get converters and formats before their headers are set. Selecting rows raises
 * FiltrosSelecionadosAlterados with one Filtro per selected entity.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;
using System.Windows.Data;
using System.Data.Common;
using System.Windows.Media;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using ValraRen.Model;
using ValraRen.Helpers.Converters;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Helpers;
using ValraRen.Model.Elemento;
using ValraRen.Helpers.Extensions;
using Cyreren.Helpers.Datas;
using Serilog;
using Autofac;
using Cyreren.Services.Model;
using ValraRen.Services;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Relatorio
{
    /// <summary>
    /// Interaction logic for RelatorioControl.xaml
    /// </summary>

    public partial class RelatorioControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Every value change, including a change to null, calls LoadTabela, which returns early on
        /// null.
        /// </summary>
        public static readonly DependencyProperty ParametrosProperty = DependencyProperty.Register(nameof(Parametros), typeof(ParametrosRelatorio), typeof(RelatorioControl),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPropriedadeChanged));

        public ParametrosRelatorio? Parametros
        {
            get => (ParametrosRelatorio?)GetValue(ParametrosProperty);
            set => SetValue(ParametrosProperty, value);
        }

        /// <summary>
        /// Reassigned on each search to the table's DefaultView; header formatting reads it, so it
        /// must be set before any column is formatted.
        /// </summary>
        public DataView? Visao { get; private set; }

        public bool DataGridVisivel { get; private set; }

        /// <summary>
        /// Ocorre quando algum cliente for selecionado.
        ///</summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;


        /// <summary>
        /// Replaced as a whole by LoadTabela; FormataColunaPeriodo looks up period column indexes
        /// in it.
        /// </summary>
        private DataTable _tabela = new();

        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// Executado quando o DependencyProperty Parametros é alterado
        /// </summary>
        private static void OnPropriedadeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as RelatorioControl)?.LoadTabela();
        }

        public RelatorioControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// A formatting exception is logged and leaves DataGridVisivel false.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                FormataColunas();
                DataGridVisivel = true;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar relatório de clientes abertos");
            }
        }

        /// <summary>
        /// Retorna os dados apresentados no DataGrid da classe RelatórioControl.xaml
        /// </summary>
        public DataTable GetDataTable()
        {
            // Only the rows the grid currently shows are returned, so an active search narrows the
            // result.
            return dataGridHistorico.GetDataTable();
        }

        /// <summary>
        /// Carrega os dados da tabela referente ao relatório.
        /// </summary>
        private void LoadTabela()
        {
            // With no parameters the previous table and view stay as they are.
            if (Parametros == null) return;

            List<EntidadePeriodoAberturas> aberturas = Parametros.Aberturas;
            Periodo[] periodos = Parametros.TodosOsPeriodos;
            DataTable tabela = new();

            // These local functions capture aberturas, periodos and tabela and run in the order
            // set at the end of the method.
            void Permissoes()
            {
                // Copying includes headers only when sharing is allowed; otherwise copying is
                // turned off.
                dataGridHistorico.ClipboardCopyMode = Parametros.PermiteCompartihar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
            }

            // The four fixed columns come first, so period i ends up at index i + 4. A period text
            // such as "a/b" becomes the column name "a-b", and FormataColunaPeriodo turns it back
            // for the header.
            void AdicionaColunas()
            {
                tabela.Columns.Add("EntidadeID", typeof(int));
                tabela.Columns.Add("EntidadeNome", typeof(string));
                tabela.Columns.Add("Total", typeof(int));
                tabela.Columns.Add("Percentual", typeof(float));

                foreach (Periodo periodo in periodos)
                {
                    tabela.Columns.Add(periodo.ToString().Replace("/", "-"), typeof(int));
                }
            }

            void AdicionaLinhas()
            {
                // Distinct depends on Entidade equality; rows are added by name here, but the view
                // later sorts them by Total.
                Entidade[] entidades = aberturas.Select(x => x.Entidade).Distinct().OrderBy(x => x.Nome).ToArray();
                // Each entity's share is taken against this grand total. For example, 25 of 200
                // openings gives 0.125, shown as 12.5% by the P1 format.
                var totalAberturas = aberturas.Sum(x => x.Aberturas);

                foreach (Entidade entidade in entidades)
                {
                    int total = aberturas.Where(x => x.Entidade == entidade).Sum(x => x.Aberturas);

                    DataRow linha = tabela.NewRow();
                    linha["EntidadeID"] = entidade.ID;
                    linha["EntidadeNome"] = entidade.Nome;
                    linha["Total"] = total;
                    linha["Percentual"] = Convert.ToSingle(total) / totalAberturas;

                    for (int i = 0; i < periodos.Length; i++)
                    {
                        Periodo periodoAtual = periodos[i];
                        // A null period leaves that cell unset (DBNull).
                        if (periodoAtual == null) continue;

                        // An entity with no openings in a period gets 0.
                        var valor = (from abertura in aberturas
                                     where abertura.Entidade == entidade && periodoAtual.Equals(abertura.Periodo)
                                     select abertura.Aberturas).Sum();

                        // The offset 4 skips the fixed columns to reach the period's column.
                        linha[i + 4] = valor;
                    }

                    tabela.Rows.Add(linha);
                }
            }

            // Columns must exist before rows are built, since rows are filled by column name and
            // index.
            AdicionaColunas();
            AdicionaLinhas();
            Permissoes();

            // The new table is stored before filtering so Visao is built from it.
            _tabela = tabela;
            // Shows the new table with a blank search, which also reformats the headers.
            ExibeDadosFiltradosNoDatagrid("");
        }

        /// <summary>
        /// Every header total is computed from Visao, so this needs a view already built.
        /// </summary>
        private void FormataColunas()
        {
            foreach (DataGridColumn coluna in dataGridHistorico.Columns)
            {
                FormataColuna(coluna);
            }
        }

        private void FormataColuna(DataGridColumn coluna)
        {
            // For columns generated from the table, the sort member path is the table column name,
            // so the switch dispatches on it.
            string? sortMemberPath = coluna.SortMemberPath;

            switch (sortMemberPath)
            {
                case "EntidadeNome":
                    FormataColunaNome(coluna);
                    break;

                case "Total":
                    FormataColunaTotal(coluna);
                    break;

                case "Percentual":
                    FormataColunaPercentual(coluna);
                    break;

                // The ID column gets no formatting; it is cancelled at generation time.
                case "EntidadeID":
                    break;
                // Any name not listed above is treated as a period column.
                default:
                    FormataColunaPeriodo(sortMemberPath, coluna);
                    break;
            }

            void FormataColunaNome(DataGridColumn coluna)
            {
                // Counts the visible rows and uses the singular label when there is exactly one.
                int contagemClientes = Visao.Count;
                IElemento entidadeConversor = ElementoFactory.GetElemento(Parametros.ElementoSelecao.TipoElemento, Parametros.VirtualDatabase);

                coluna.Header = new ColunaTotal(entidadeConversor.NomeSingular, $"{contagemClientes.FormatAsNumeric()} {(contagemClientes == 1 ? entidadeConversor.NomeSingular.ToLower() : entidadeConversor.NomePlural.ToLower())}");
                coluna.CellStyle = (Style)FindResource("DataGridCellStyle");
                (coluna as DataGridTextColumn)!.FontFamily = (FontFamily)FindResource("DemiBold");
            }

            void FormataColunaTotal(DataGridColumn coluna)
            {
                // Sums Total over the visible rows; for example, rows with 3 and 5 give "8
                // clientes".
                int clientes = Enumerable.Range(0, Visao.Count).Sum(i => Convert.ToInt32(Visao[i]["Total"]));

                coluna.Header = new ColunaTotal("Total", $"{clientes.FormatAsNumeric()} {(clientes == 1 ? "cliente" : "clientes")}", eEstiloTotalColuna.Numerico);
                coluna.CellStyle = (Style)FindResource("DataGridCellStyleRightBorderRight");
            }

            void FormataColunaPercentual(DataGridColumn coluna)
            {
                // The header always shows "100%", whatever the filter.
                coluna.Header = new ColunaTotal("% Total", "100%", eEstiloTotalColuna.Percentual);
                coluna.CellStyle = (Style)FindResource("PercentualCellStyleBorderRight");
            }

            void FormataColunaPeriodo(string nomeColuna, DataGridColumn coluna)
            {
                // Visao is a view of _tabela, so this index addresses the same period column in
                // each row view.
                int numeroColuna = _tabela.Columns.IndexOf(nomeColuna);
                int clientes = Enumerable.Range(0, Visao.Count).Sum(i => Convert.ToInt32(Visao[i][numeroColuna]));

                // Puts the '/' back that AdicionaColunas replaced.
                coluna.Header = new ColunaTotal(nomeColuna.Replace("-", "/"), $"{clientes.FormatAsNumeric()} {(clientes == 1 ? "cliente" : "clientes")}", eEstiloTotalColuna.Numerico);
            }
        }

        /// <summary>
        /// A non-blank search selects every matching row, which raises SelectionChanged and so
        /// reports them as filters; a blank search clears the selection.
        /// </summary>
        public void Busca(string termo)
        {
            ExibeDadosFiltradosNoDatagrid(termo);

            if (!string.IsNullOrWhiteSpace(termo))
            {
                dataGridHistorico.SelectAll();
            }
            else
            {
                dataGridHistorico.UnselectAll();
            }
        }

        private void DataGridHistorico_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (Parametros == null) return;
            // Without a bank type no Filtro can be built, so no event is raised.
            if (Parametros.ElementoSelecao.TipoBanco == null) return;

            try
            {
                // Each selected row supplies its hidden ID and its name; any exception here is
                // logged and the event is not raised.
                List<Filtro> filtrosSelecionados = dataGridHistorico.SelectedItems.Cast<DataRowView>().Select(item =>
                    new Filtro(Parametros.ElementoSelecao.TipoBanco.Value, (int)item["EntidadeID"], (string)item["EntidadeNome"])).ToList();

                FiltrosSelecionadosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtrosSelecionados));
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao selecionar clientes");
            }
        }

        private void ExibeDadosFiltradosNoDatagrid(string termoBusca)
        {
            var termos = new BuscaHelper(termoBusca).Termos;

            // For the same table, DefaultView is the same object each time, so the filter and sort
            // below overwrite the earlier ones.
            Visao = _tabela.DefaultView;

            // Every term must appear in the name. For example, "ana sil" becomes EntidadeNome LIKE
            // '*ana*' AND EntidadeNome LIKE '*sil*'.
            Visao.RowFilter = termos.Length == 0 ? "" : string.Join(" AND ", termos.Select(termo => $"EntidadeNome LIKE '*{EscapaTermoFiltro(termo)}*'"));

            // Largest totals come first, matching the sort arrow set in IniciaColunaTotal.
            Visao.Sort = "Total DESC";

            // Reformats so the header totals reflect only the filtered rows.
            FormataColunas();
        }

        /// <summary>
        /// Escapes a term for a DataView LIKE pattern: wildcards and brackets are wrapped in
        /// brackets and quotes are doubled. For example, "50%" becomes "50[%]" and "o'neil" becomes
        /// "o''neil".
        /// </summary>
        private static string EscapaTermoFiltro(string termo)
        {
            StringBuilder resultado = new();

            foreach (char caractere in termo)
            {
                if (caractere == '*' || caractere == '%' || caractere == '[' || caractere == ']')
                    resultado.Append('[').Append(caractere).Append(']');
                else if (caractere == '\'')
                    resultado.Append("''");
                else
                    resultado.Append(caractere);
            }

            return resultado.ToString();
        }

        /// <summary>
        /// EntidadeID is cancelled, so it is not shown but stays in each row for building selection
        /// filters.
        /// </summary>
        private void dataGridHistorico_AutoGeneratingColumn(object sender, DataGridAutoGeneratingColumnEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "EntidadeID":
                    e.Cancel = true;
                    break;

                case "Total":
                    IniciaColunaTotal(e.Column);
                    break;

                case "Percentual":
                    IniciaColunaPercentual(e.Column);
                    break;

                case "EntidadeNome":
                    break;

                default:
                    IniciaColunaMes(e.Column);
                    break;
            }

            // Runs for cancelled columns too; the EntidadeID case in FormataColuna does nothing.
            FormataColuna(e.Column);

            void IniciaColunaTotal(DataGridColumn coluna)
            {
                // The casts here expect a text column with a Binding, which the grid generates for
                // these number and string columns.
                DataGridTextColumn column = (DataGridTextColumn)coluna;
                ((Binding)column.Binding).Converter = new EmptyIntConverter();
                // Only sets the sort arrow; the actual order comes from Visao.Sort.
                column.SortDirection = System.ComponentModel.ListSortDirection.Descending;
            }

            void IniciaColunaPercentual(DataGridColumn coluna)
            {
                DataGridTextColumn column = (DataGridTextColumn)coluna;
                ((Binding)column.Binding).StringFormat = "P1";
            }

            void IniciaColunaMes(DataGridColumn coluna)
            {
                DataGridTextColumn column = (DataGridTextColumn)coluna;
                ((Binding)column.Binding).Converter = new EmptyIntConverter();
            }
        }
    }
}
