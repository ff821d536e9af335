/*
 * Shows a pivot table of the virtual database as a WPF control: rows, columns and the summed value
 * are each picked by an eTipoSelecao. On load, the three choices are read from preferences and
 * Atualiza builds a DataTable on a worker thread through TabelaDinamicaServices. The DataTable's
 * view is then exposed as Lista. As the grid auto-generates a column for each table column,
 * dataGrid_AutoGeneratingColumn styles it in order, using the _colunaGeradaAtual counter that
 * Atualiza resets. Any later change to a choice rebuilds the table and writes the choices back to
 * preferences. Selecting rows raises quick filters built from each row's code and name.
 */
using PropertyChanged;
using ValraRen.Helpers.Converters;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupCompartilhamento;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Analise.TabelaDinamica
{
    /// <summary>
    /// Lógica interna para TabelaDinamicaView.xaml
    /// </summary>
    public partial class TabelaDinamicaView : UserControl, IModulo, INotifyPropertyChanged
    {
        /// <summary>
        /// Stays false until the first load finishes, so that setting the choices from preferences
        /// does not trigger extra rebuilds.
        /// </summary>
        private bool _carregado;
        /// <summary>
        /// Created in the constructor on the UI thread, so its callback is posted back to that
        /// thread and can set Progresso from the worker task.
        /// </summary>
        private readonly Progress<double> _progresso;
        /// <summary>
        /// Belongs to the most recent Atualiza call; starting a new rebuild cancels the previous
        /// one.
        /// </summary>
        private CancellationTokenSource _cancellationTokenSource;
        private int _colunaGeradaAtual;
        /// <summary>
        /// Maps each value column's numeric id, taken from its DataTable column name, to the text
        /// shown in its header.
        /// </summary>
        private Dictionary<int, string> _columnNames;

        public bool PermiteCompartilhar { get; private set; }
        public Func<string, Task> CreateExcelFile => SaveExcelFile;
        /// <summary>
        /// Only usable for export when PermiteCompartilhar is set, since the copy mode is otherwise
        /// None.
        /// </summary>
        public Action CopiarConteudo => () =>
        {
            dataGrid.Copiar();
        };
        /// <summary>
        /// Built from the lower-cased names of the current row, column and value elements.
        /// </summary>
        public string NomeModuloCompartilhamento => $"Tabela dinâmica de {ElementoLinha.NomePlural.ToLower()} x {ElementoColuna.NomePlural.ToLower()} agrupada por {ElementoValor.NomeSingular.ToLower()}";
        public VirtualDatabase.DataModel.Database VirtualDatabase { get; private set; }
        public DataView Lista { get; set; }
        public eTipoSelecao TipoLinha { get; set; } = eTipoSelecao.Cliente;
        public eTipoSelecao TipoColuna { get; set; } = eTipoSelecao.Marca;
        public eTipoSelecao TipoValor { get; set; } = eTipoSelecao.Valor;
        /// <summary>
        /// These three are resolved through ElementoFactory on every read, so they always follow
        /// the current Tipo values.
        /// </summary>
        public IElementoFiltro ElementoLinha => ElementoFactory.GetElementoFiltro(TipoLinha, VirtualDatabase);
        public IElementoFiltro ElementoColuna => ElementoFactory.GetElementoFiltro(TipoColuna, VirtualDatabase);
        public IElemento ElementoValor => ElementoFactory.GetElemento(TipoValor, VirtualDatabase);
        public DataGridClipboardCopyMode TipoCopiaDatagrid { get; set; }
        public Style EstiloColunaTotal { get; set; }
        /// <summary>
        /// A new list is returned on each read.
        /// </summary>
        public List<eTipoSelecao> NaoExibirTipos => [eTipoSelecao.Pedido, eTipoSelecao.ItemDePedido];
        public bool BotaoClientesVisivel => TipoLinha == eTipoSelecao.Cliente;
        public bool BotaoPainelSelecionado { get; set; }
        /// <summary>
        /// True only while the panel toggle is on and the rows are clients.
        /// </summary>
        public bool PainelVisivel => BotaoPainelSelecionado && BotaoClientesVisivel;
        public int[] ClientesSelecionados { get; set; }
        public bool TipoSelecaoEhCliente => TipoLinha == eTipoSelecao.Cliente;
        public ColunaTotal EntidadeHeader { get; set; }
        public ColunaTotal ValorHeader { get; set; }

        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

        /// <summary>
        /// These On…Changed methods are the hooks PropertyChanged weaving calls after the matching
        /// Tipo property is set.
        /// </summary>
        public async void OnTipoLinhaChanged() => await SelecaoAlterada();

        public async void OnTipoColunaChanged() => await SelecaoAlterada();
        public async void OnTipoValorChanged() => await SelecaoAlterada();

        private async Task SelecaoAlterada()
        {
            try
            {
                // Ignores the changes made by CarregaTipos during loading.
                if (!_carregado) { return; }

                await Atualiza();
                
                SalvaPreferencias();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Tabela Dinâmica]: Erro");
                _ = MessageBox.Show("Houve um erro ao carregar a Tabela Dinâmica. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public eModulo TipoModulo => eModulo.TabelaDinamica;
        public string Nome => "Tabela Dinâmica";
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuTabelaDinamica");
        public bool PermiteFiltros => true;
        public bool TelaCheia { get; set; }
        public bool EstaProcessando { get; set; }
        public bool PermiteBusca => false;
        public bool PermiteData => true;
        public bool TelaGrande { get; set; }
        /// <summary>
        /// Treated as having a result while no database is set. Otherwise true only if there is at
        /// least one sale.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase == null || VirtualDatabase.Vendas.Any();

        public double Progresso { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        public double LarguraMinimaTelaGrande { get; set; } = 1000;

        public TabelaDinamicaView(VirtualDatabase.DataModel.Database database, bool permiteExportar)
        {
            InitializeComponent();

            VirtualDatabase = database;
            // The lambda runs on the UI thread through the captured context.
            _progresso = new Progress<double>((double progresso) => Progresso = progresso);
            PermissaoCompartilhamento(permiteExportar);
        }

        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Tabela Dinâmica]: Iniciando...");
            
            try
            {
                // Sets the three Tipo properties before _carregado is true, so their change hooks
                // return early and Atualiza runs once here.
                CarregaTipos();
                await Atualiza();
                BotaoPainelSelecionado = Preferencias.GetPreferencias().Desempenho_TabelaDinamica_PainelVisivel;
                _carregado = true;
                TelemetriaStorage.RegistrarEvento("Tabela Dinâmica");
                Log.Information("[Tabela Dinâmica]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Tabela Dinâmica]: Erro");
                _ = MessageBox.Show("Desculpe, ocorreu um erro ao abrir este módulo.\n\nPor favor, tente novamente ou reinstale o Cyreren.", "Erro ao abrir módulo", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                Log.Information("[Tabela Dinâmica]: Finalizado");
            }
        }

        private void PermissaoCompartilhamento(bool permiteExportar)
        {
            // Without export permission the grid copies nothing to the clipboard.
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
            PermiteCompartilhar = permiteExportar;
        }

        private void CarregaTipos()
        {
            var preferencias = Preferencias.GetPreferencias();
            TipoLinha = preferencias.Desempenho_TabelaDinamica_TipoLinha;
            TipoColuna = preferencias.Desempenho_TabelaDinamica_TipoColuna;
            TipoValor = preferencias.Desempenho_TabelaDinamica_TipoValor;
        }

        public async Task Atualiza()
        {
            EstaProcessando = true;

            // A rebuild still running from an earlier call gets cancelled and ends in the
            // OperationCanceledException branch.
            _cancellationTokenSource?.Cancel();

            _cancellationTokenSource = new CancellationTokenSource();

            // The grid regenerates its columns when the new Lista is assigned, and column
            // numbering has to start again from the hidden code column.
            _colunaGeradaAtual = 0;

            // Subscribers receive an empty filter set before the table is rebuilt.
            FiltrosRapidosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs());

            try
            {
                await Task.Run(() =>
                {
                    // The service returns the table together with the id-to-name map used by the
                    // column headers and the Excel export.
                    var (dataTable, columnNames) = TabelaDinamicaServices.GetTabelaDinamica(TipoLinha, TipoColuna, TipoValor, VirtualDatabase, _progresso, _cancellationTokenSource.Token);

                    Lista = dataTable.DefaultView;
                    _columnNames = columnNames;
                });

                EstaProcessando = false;
            }
            catch (OperationCanceledException)
            {
                // EstaProcessando is left true here. The only canceller in this code is a newer
                // Atualiza call, which set the flag itself and will clear it.
                Log.Warning("[Carregando relatório]: Pesquisa cancelada");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Carregando relatório]: Erro");
                EstaProcessando = false;
            }
        }

        public void Dispose()
        {
            
        }

        private async Task SaveExcelFile(string caminho)
        {
            if (dataGrid == null) { throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid)); }
            // Export headers are "Código", the row element's singular name, then the value column
            // names in the order the map yields them.
            var columnNames = new[] { "Código", ElementoLinha.NomeSingular }.Concat(_columnNames.Values).ToArray();
            // ToTable copies the rows in the view's current order. The predicate is false only for
            // column 0.
            await Helpers.ExcelHelpers.SaveExcelFileAsync(Lista.ToTable(), columnNames, caminho,
                columnNumber => columnNumber != 0);
        }

        /// <summary>
        /// Only the shared preferences object is changed here.
        /// </summary>
        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();
            preferencias.Desempenho_TabelaDinamica_TipoLinha = TipoLinha;
            preferencias.Desempenho_TabelaDinamica_TipoColuna = TipoColuna;
            preferencias.Desempenho_TabelaDinamica_TipoValor = TipoValor;
        }

        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Row elements with no database type cannot become filters.
            if (ElementoLinha.TipoBanco == null) { return; }

            // Column 0 holds the row's integer code and column 1 its name. Both are read by
            // position.
            var filtros = dataGrid.SelectedItems.Cast<DataRowView>()
                .Select(rowView => new Filtro((eTipo)ElementoLinha.TipoBanco, (int)rowView[0], (string)rowView[1])).Where(x => x != null).ToList();

            if (filtros.Any()) { FiltrosRapidosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros)); }

            // Updated even when nothing is selected, which leaves an empty array.
            ClientesSelecionados = filtros.Select(filtro => filtro.Id.Value).ToArray();
        }

        private void dataGrid_AutoGeneratingColumn(object sender, DataGridAutoGeneratingColumnEventArgs e)
        {
            // Nothing is styled or counted until a table with columns exists.
            if (Lista == null || Lista.Table == null || Lista.Table.Columns.Count == 0) { return; }
            try
            {
                e.Column.MinWidth = 150;

                // Column 0 is the code. It is kept in the data for filters and export but hidden.
                if (_colunaGeradaAtual == 0) { e.Column.Visibility = Visibility.Collapsed; }
                else if (_colunaGeradaAtual == 1)
                {
                    int totalLinhas = Lista.Table.Rows.Count;
                    // The header counts the rows, for example 3 rows give "3" followed by the
                    // lower-cased plural and 1 row gives the singular.
                    e.Column.Header = new ColunaTotal(ElementoLinha.NomeSingular, $"{totalLinhas} {(totalLinhas == 1 ? ElementoLinha.NomeSingular : ElementoLinha.NomePlural).ToLower()}");
                }
                else if (e.Column is not DataGridTextColumn column) { return; }
                else
                {
                    IValueConverter GetConverter(Type tipoValor)
                    {
                        return tipoValor switch
                        {
                            _ when tipoValor == typeof(decimal) => new DecimalToMoneyColorConverter(),
                            _ => new NumberToColorConverter()
                        };
                    }

                    int colunaIndex = Lista.Table.Columns.IndexOf(e.PropertyName);
                    // Value columns are named by the numeric id that keys _columnNames, so a name
                    // that does not parse throws and is logged below.
                    var id = Convert.ToInt32(Lista.Table.Columns[colunaIndex].ColumnName);
                    // The counter is used as the DataTable column index, which relies on columns
                    // being generated in table order.
                    double valorTotalColuna = Lista.Table.AsEnumerable().Sum(x => Convert.ToDouble(x[_colunaGeradaAtual]));

                    column.Header = new ColunaTotal(_columnNames[id], ElementoValor.FormatoTotal.Invoke(valorTotalColuna), ElementoValor.EstiloTotalColuna, eCorDestaque.Valor);
                    column.CellStyle = ElementoValor.GetEstiloColuna();

                    // Decimal values get the money colour converter. Any other type gets the
                    // number colour converter.
                    var converter = GetConverter(ElementoValor.Type);
                    var elementStyle = new Style(typeof(TextBlock));
                    elementStyle.Setters.Add(new Setter(TextBlock.ForegroundProperty,
                        new Binding(e.PropertyName) { Converter = converter }));
                    column.ElementStyle = elementStyle;

                    var stringFormat = ElementoValor.GetStringFormat();
                    // This gives a three-section format: positive values, negative values with an
                    // explicit minus, and zero shown as an empty cell.
                    column.Binding.StringFormat = "{0:" + stringFormat + ";-" + stringFormat + ";''}";
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao gerar coluna");
            }

            // Reached after each handled column, including ones whose styling failed, but not
            // after the early returns above.
            _colunaGeradaAtual++;
        }

        private void PainelCliente_AdicionarAba(object sender, AdicionarAbaEventArgs e)
        {
            // Forwards the panel's new-tab request to whoever hosts this module.
            AdicionarAba?.Invoke(sender, e);
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            var preferencias = Preferencias.GetPreferencias();
            // Saves the panel toggle so the next load can restore it.
            preferencias.Desempenho_TabelaDinamica_PainelVisivel = BotaoPainelSelecionado;
        }

        private void PainelClienteControl_BotaoFecharClicado(object sender, EventArgs e)
        {
            BotaoPainelSelecionado = false;
        }

        public event EventHandler DadosAtualizados;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
    }
}
