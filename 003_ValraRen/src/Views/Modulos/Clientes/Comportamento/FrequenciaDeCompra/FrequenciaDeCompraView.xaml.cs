/*
 * WPF user control that lists each customer's purchase frequency, built from the injected Database
 * and two thresholds: a minimum number of days with purchases and a minimum value per day. On
 * Loaded it reads the saved preferences, sets the thresholds and panel visibility, then calls
 * Atualiza. Atualiza builds the rows on a background task and sorts them by Frequencia. It then
 * rebuilds the column headers and exposes the rows through a collection view. The search box
 * filters that view, selecting rows raises customer quick filters, and the settings panel feeds
 * new thresholds back into Atualiza. The customer and settings panels exclude each other, and
 * their visibility is saved once loading has finished.
 */
using Dapper;
using Microsoft.Web.WebView2.Wpf;
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra
{
    /// <summary>
    /// Lógica interna para FrequenciaDeCompraView.xaml
    /// </summary>
    [AddINotifyPropertyChangedInterface]
    public partial class FrequenciaDeCompraView : UserControl, IModulo, IDisposable
    {
        /// <summary>
        /// Stays false until Loaded finishes, even when loading fails, so the panel flags set from
        /// preferences during loading are not saved back straight away.
        /// </summary>
        private bool _iniciado;
        /// <summary>
        /// Thresholds passed to ItemLista.Lista; they come from preferences on load and from the
        /// settings panel afterwards.
        /// </summary>
        private int _minimoDiasComCompras;
        private decimal _valorMinimoPedido;

        public Database? VirtualDatabase { get; private set; }
        public List<ItemLista>? Lista { get; set; }
        public ICollectionView? ListaView { get; set; }
        public Func<double, string>? FormatLegendaGrafico { get; set; }
        public DataGridClipboardCopyMode TipoCopiaDatagrid { get; set; }
        public bool ColunaPercentualVisivel { get; set; }
        public bool DataGridVisivel { get; set; }
        public bool BuscaVisivel { get; set; }
        public bool PossuiPermissao { get; set; }
        public bool PainelClienteVisivel { get; set; }
        public bool PainelConfiguracoesVisivel { get; set; }
        public int[]? ClientesSelecionados { get; set; }
        /// <summary>
        /// Initial values handed to the settings panel, built from the same preference fields as
        /// the two thresholds above.
        /// </summary>
        public ValraRen.Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra.PainelConfigurarFrequencia.PainelConfiguracoesFrequenciaOptions? ConfiguracoesFrequencia { get; private set; }

        /// <summary>
        /// The PropertyChanged weaver calls this after PainelConfiguracoesVisivel changes. Opening
        /// this panel closes the customer panel, which triggers that panel's handler and a second
        /// save; closing it changes nothing else, so the two handlers cannot loop.
        /// </summary>
        public void OnPainelConfiguracoesVisivelChanged()
        {
            if (PainelConfiguracoesVisivel)
                PainelClienteVisivel = false;

            SalvaPreferencias();
        }

        /// <summary>
        /// Mirror of the handler above. If both preferences are true on load, the customer panel
        /// opens first and is then closed by the configuration panel, so the configuration panel
        /// wins.
        /// </summary>
        public void OnPainelClienteVisivelChanged()
        {
            if (PainelClienteVisivel)
                PainelConfiguracoesVisivel = false;

            SalvaPreferencias();
        }
        public bool PermiteCompartilhar { get; private set; }

        public Func<string, System.Threading.Tasks.Task>? CreateExcelFile => SaveExcel;
        public Action? CopiarConteudo => () => dataGrid?.Copiar();

        public string NomeModuloCompartilhamento => "Relatório de frequência de compras de clientes";
        public ColunaTotal? ColunaCliente { get; private set; }
        public ColunaTotal? ColunaFrequencia { get; private set; }
        public ColunaTotal? ColunaStatusFrequencia { get; private set; }
        public ColunaTotal? ColunaValorPorMes { get; private set; }
        public ColunaTotal? ColunaValorTotal { get; private set; }
        public ColunaTotal? ColunaDiasComCompras { get; private set; }
        public ColunaTotal? ColunaRepresentante { get; private set; }
        public bool ColunaStatusFrequenciaVisivel { get; private set; }
        public eModulo TipoModulo => eModulo.FrequenciaDeCompra;
        public string Nome => "Frequência de Compras";
        public ImageSource? Icone => (ImageSource)FindResource("IconeMenuClienteFrequencia")!;
        public bool PermiteFiltros => true;

        public bool Carregando { get; set; } = true;

        public bool TelaCheia { get; set; }
        public bool EstaProcessando { get; set; }
        public bool PermiteBusca => false;
        public bool PermiteData => true;
        public bool TelaGrande { get; set; }
        /// <summary>
        /// Reports a result while no database is attached, and otherwise only when there is at
        /// least one sale.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase is null || VirtualDatabase.Vendas.Any();
        public double LarguraMinimaTelaGrande { get; set; } = 800;

        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;

        public event EventHandler? DadosAtualizados;
        public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
        /// <summary>
        /// When exporting is not allowed, clipboard copy is switched off at once, before Loaded
        /// sets TipoCopiaDatagrid the same way.
        /// </summary>
        public FrequenciaDeCompraView(Database database, bool permiteExportar)
        {
            InitializeComponent();

            VirtualDatabase = database;
            PermiteCompartilhar = permiteExportar;

            if (!permiteExportar)
                dataGrid.ClipboardCopyMode = DataGridClipboardCopyMode.None;
        }

        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Frequência de compra]: Iniciando...");

            try
            {
                // PossuiPermissao is false until this line runs, so an earlier call to Atualiza
                // does nothing.
                PossuiPermissao = VirtualDatabase!.PossuiValor;

                var preferences = Preferencias.GetPreferencias();

                ConfiguracoesFrequencia = new PainelConfigurarFrequencia.PainelConfiguracoesFrequenciaOptions
                {
                    NumeroMinimoDeDiasComComprasInicial = preferences.FrequenciaDeCompras_MinimoPedidos,
                    ValorMinimoDiaInicial = preferences.FrequenciaDeCompras_ValorMinimoDia,
                };

                _minimoDiasComCompras = preferences.FrequenciaDeCompras_MinimoPedidos;
                _valorMinimoPedido = preferences.FrequenciaDeCompras_ValorMinimoDia;
                PainelClienteVisivel = preferences.FrequenciaDeCompras_PainelClienteVisivel;
                PainelConfiguracoesVisivel = preferences.FrequenciaDeCompras_PainelConfiguracoesVisivel;

                // Runs before _iniciado is set. Any exception from this call or from the lines
                // before it is logged here and not rethrown.
                await Atualiza();

                TipoCopiaDatagrid = PermiteCompartilhar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;

                TelemetriaStorage.RegistrarEvento("Frequência de compras");

                Log.Information("[Frequência de compra]: Carregado com sucesso");
            }
            catch (Exception err)
            {
                Log.Error(err, "[Frequência de compra]: Erro");
            }
            finally
            {
                _iniciado = true;
            }
        }

        /// <summary>
        /// Recomputes the whole list with the current thresholds and the DesconsiderarDevolucoes
        /// preference, which is read again on every call. Returns at once without permission.
        /// </summary>
        public async System.Threading.Tasks.Task Atualiza()
        {
            if (!PossuiPermissao) return;

            Carregando = true;

            var desconsiderarDevolucoes = Preferencias.GetPreferencias().DesconsiderarDevolucoes;
            // The status column is shown only when the database has no active filters; SaveExcel
            // reads this same flag.
            ColunaStatusFrequenciaVisivel = !VirtualDatabase!.Filtros.Any();
            try
            {
                // The list is built and sorted off the UI thread, ascending by Frequencia. The
                // header, view and flag assignments after the await run only once it completes.
                Lista = await System.Threading.Tasks.Task.Run(() => ItemLista
                            .Lista(VirtualDatabase!, _minimoDiasComCompras, _valorMinimoPedido, desconsiderarDevolucoes)
                            .OrderBy(x => x.Frequencia)
                            .ToList()
                        );

                // Headers are rebuilt with the full row count, which also clears any count left
                // over from an earlier search.
                FormataColunas(Lista.Count);
                ListaView = CollectionViewSource.GetDefaultView(Lista);
                DataGridVisivel = true;
                BuscaVisivel = false;
            }
            catch
            {
                // Rethrows unchanged, so the caller sees the error while finally still clears
                // Carregando.
                throw;
            }
            finally
            {
                Carregando = false;
            }
        }

        /// <summary>
        /// Only the customer header carries a total: the count worded through DescricaoTotal with
        /// singular and plural forms. The other headers get an empty total string plus style,
        /// highlight colour and an optional tooltip.
        /// </summary>
        private void FormataColunas(int quantidadeClientes)
        {
            if (VirtualDatabase is null) return;

            ColunaCliente = new ColunaTotal("Cliente", quantidadeClientes.DescricaoTotal("cliente", "clientes"));
            ColunaFrequencia = new ColunaTotal("Compra a cada quantos dias", "", eEstiloTotalColuna.Percentual, eCorDestaque.KPI, "A cada quantos dias, em média, o cliente faz uma compra.");
            ColunaStatusFrequencia = new ColunaTotal("Frequência de compras", "", eEstiloTotalColuna.Texto, eCorDestaque.KPI);
            ColunaValorPorMes = new ColunaTotal("Valor médio mensal", "", eEstiloTotalColuna.Dinheiro, eCorDestaque.Informacao, "Valor médio que o cliente compra por mês.\n\nClientes com poucas compras podem não ter esse valor exibido.");
            ColunaValorTotal = new ColunaTotal("Valor total", "", eEstiloTotalColuna.Dinheiro, eCorDestaque.Informacao);
            ColunaDiasComCompras = new ColunaTotal("Comprou quantas vezes", "", eEstiloTotalColuna.Numerico, eCorDestaque.Informacao, "Em quantos dias diferentes o cliente realizou ao menos uma compra de acordo com as configurações de frequência selecionadas.");
            ColunaRepresentante = new ColunaTotal("Último representante", "", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        }

        public void Dispose()
        {
        }

        /// <summary>
        /// Converts the grid to a table, using Lista as the rows, and writes it to the given path.
        /// </summary>
        private async System.Threading.Tasks.Task SaveExcel(string caminho)
        {
            if (dataGrid == null)
            {
                throw new ArgumentNullException(nameof(dataGrid));
            }

            using var dataTable = dataGrid.ToDataTable(Lista!);

            await dataTable.SaveExcelFileAsync(caminho, i =>
            {
                // The callback returns false only for index 1, and only while the status column is
                // visible. Every other index returns true.
                if (ColunaStatusFrequenciaVisivel && i == 1)
                    return false;

                return true;
            });
        }

        /// <summary>
        /// Each selected row becomes a customer filter built from its ID and name. The quick-filter
        /// event is raised only when at least one row is selected.
        /// </summary>
        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var filtros = dataGrid.SelectedItems
                .Cast<ItemLista>()
                .Select(item => new Filtro(eTipo.Cliente, item.ClienteID, item.Cliente))
                .ToList();

            if (filtros.Count > 0)
                FiltrosRapidosAlterados!.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));

            // Updated on every selection change, so clearing the selection leaves an empty array.
            ClientesSelecionados = filtros.Select(filtro => filtro.Id!.Value).ToArray();
        }

        private void Busca_BuscaAtualizada(object sender, EventArgs e)
        {
            var busca = new BuscaHelper(Busca.Valor);

            // Replacing the filter re-evaluates the view; rows that are not ItemLista always stay
            // visible.
            ListaView!.Filter = (object item) =>
            {
                if (item is not ItemLista linha)
                    return true;

                // Matches the search text against the customer name and the last representative
                // only.
                return busca.EhVisivel(linha.Cliente, linha.UltimoRepresentante);
            };

            // Counts the rows still visible so the customer total follows the search, for example
            // 120 customers filtered down to 15 shows 15.
            var qtd = ListaView.Cast<object>().Count();

            FormataColunas(qtd);
        }

        private void PainelCliente_AdicionarAba(object sender, AdicionarAbaEventArgs e)
        {
            AdicionarAba?.Invoke(sender, e);
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            // Only sets the value on the preferences object; nothing is saved to disk at this
            // point.
            Preferencias.GetPreferencias().FrequenciaDeCompras_PainelClienteVisivel = PainelClienteVisivel;
        }

        private void Busca_BuscaFechada(object sender, EventArgs e) => BuscaVisivel = false;

        private void PainelConfigurarAtividade_BotaoFecharClicado(object sender, EventArgs e)
            => PainelConfiguracoesVisivel = false;

        /// <summary>
        /// Stores both panel flags and persists them; it does nothing while loading is still in
        /// progress.
        /// </summary>
        private void SalvaPreferencias()
        {
            if (!_iniciado) return;

            var preferences = Preferencias.GetPreferencias();

            preferences.FrequenciaDeCompras_PainelConfiguracoesVisivel = PainelConfiguracoesVisivel;
            preferences.FrequenciaDeCompras_PainelClienteVisivel = PainelClienteVisivel;

            preferences.Salvar();
        }

        private void PainelClienteControl_BotaoFecharClicado(object sender, EventArgs e)
            => PainelClienteVisivel = false;

        private void PainelConfigurar_BotaoFecharClicado(object sender, EventArgs e)
            => PainelConfiguracoesVisivel = false;

        private async void PainelConfigurarAtividade_ParametrosAtualizados(object sender, Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra.PainelConfigurarFrequencia.ConfiguracoesFrequenciaAlteradasEventArgs e)
        {
            // The panel has saved the new thresholds to the preferences, where the next load
            // reads them.
            _minimoDiasComCompras = e.MinimoDiasComCompras;
            _valorMinimoPedido = e.ValorMinimoDia;

            // Rebuilds rows, headers and view with the thresholds just received.
            await Atualiza();
        }
    }
}
