/*
 * Drives a sales dashboard screen in WPF: it builds a menu of analysable elements, and for the
 * chosen element it loads a history chart with its period tables, a total, rankings by client,
 * product and representative, and a table of top sales. LoadDataAsync runs first; it builds
 * ItensMenu on a worker thread and then picks a default item. Picking an item runs
 * OnItemMenuSelecionadoChanged, which calls AtualizaValoresAsync. That method loads the history,
 * then the total, then the rankings and the top-sales table, because the rankings divide by
 * ValorTotal. Every step reads the shared VirtualDatabase and ElementoSelecionado, and most
 * results are published only through bindable properties.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using LiveCharts;
using LiveCharts.Wpf;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.TipoHistorico;
using ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.Totais;
using Cyreren.Helpers.Datas;
using Dia = Cyreren.Helpers.Datas.Dia;
using Mes = Cyreren.Helpers.Datas.Mes;
using Bimestre = Cyreren.Helpers.Datas.Bimestre;
using Trimestre = Cyreren.Helpers.Datas.Trimestre;
using Semestre = Cyreren.Helpers.Datas.Semestre;
using Ano = Cyreren.Helpers.Datas.Ano;
using Cliente = ValraRen.Model.Elemento.Cliente;
using Produto = ValraRen.Model.Elemento.Produto;
using Representante = ValraRen.Model.Elemento.Representante;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs
{
    /// <summary>
    /// View model for the dashboard. Its bindable properties are written both on the UI thread and
    /// inside Task.Run blocks, and change notification goes through the PropertyChanged event
    /// declared below.
    /// </summary>
    public class DashboardVendasViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// The four grids are handed in by the view. They are used only to copy content to the
        /// clipboard and to shape the columns of the Excel exports, and they may be null, which the
        /// export methods check.
        /// </summary>
        private DataGrid _dataGridMaioresVendas;
        private DataGrid _dataGridMaioresClientes;
        private DataGrid _dataGridMaioresProdutos;
        private DataGrid _dataGridMaioresRepresentantes;
        private (PopupSelecao.eTipoSelecao tipoSelecao, DateTime data)? _tipoSelecaoAtual;
        /// <summary>
        /// Keeps the element types the user has opened, so the menu can show a group of recommended
        /// entries. It is created in the constructor by CarregaRecomendacoes.
        /// </summary>
        private TiposRecomendacoesManager _sugestoesManager;

        #region Propriedades
        public event PropertyChangedEventHandler PropertyChanged;
        public VirtualDatabase.DataModel.Database VirtualDatabase { get; private set; }
        public PopupSelecao.eTipoSelecao TipoDashboard { get; set; }
        public ItemMenu[] ItensMenu { get; set; }
        public IElemento ElementoSelecionado { get; set; }
        public ItemMenu ItemMenuSelecionado { get; set; }
        /// <summary>
        /// Runs after ItemMenuSelecionado changes and reloads the whole dashboard. If the selection
        /// is null, AtualizaValoresAsync picks a default item itself; that assignment runs this
        /// handler again with a non-null item. Because the method is async void, exceptions are
        /// caught here, shown to the user and logged, so a failed report cannot end the process.
        /// </summary>
        public async void OnItemMenuSelecionadoChanged()
        {
            try
            {
                await AtualizaValoresAsync();
                if (ItemMenuSelecionado == null)
                    return;

                // Only real selections are counted as uses, so the recommendations reflect what
                // the user actually opened. The count is recorded after the load has succeeded.
                _sugestoesManager?.IniciaUsoTipo(ItemMenuSelecionado.TipoSelecao);
                TelemetriaStorage.RegistrarEvento("Dashboard de Vendas - " + ItemMenuSelecionado.Nome);
            }
            catch (Exception error)
            {
                MessageBox.Show("Desculpe, não foi possível carregar este relatório. Tente novamente com outros filtros ou datas.", "Erro ao abrir relatório", MessageBoxButton.OK, MessageBoxImage.Error);
                Serilog.Log.Error(error, $"[Dashboard de vendas]: Erro ao carregar");
            }
        }
        /// <summary>
        /// Top five recommended types. It is filled once in the constructor and is not refreshed
        /// when the manager records new uses.
        /// </summary>
        public List<PopupSelecao.eTipoSelecao> Sugestoes { get; private set; }
        public bool TelaCheia { get; set; }
        /// <summary>
        /// Turns clipboard copy off entirely when sharing is not allowed. Otherwise copied rows
        /// include the column headers.
        /// </summary>
        public DataGridClipboardCopyMode TipoCopiaDatagrid
        {
            get
            {
                if (PermiteCompartilhar == false)
                    return DataGridClipboardCopyMode.None;

                return DataGridClipboardCopyMode.IncludeHeader;
            }
        }
        public bool TelaEstaGrande { get; set; }
        public string NomeGrupoRadioMenu { get; set; }
        public bool CarregandoMenu { get; set; }
        public bool ConteudoVisivel { get; set; }
        public string TituloModulo { get; set; }
        public string DescricaoTipoSingular { get; set; }
        public string DescricaoTipoPlural { get; set; }
        public string DescricaoTipoSigla { get; private set; }
        public ImageSource Icone { get; set; }
        public bool CarregandoTotais { get; set; }
        public double ValorTotal { get; set; }
        public bool CarregandoRankingClientes { get; set; }
        public bool CarregandoRankingProdutos { get; set; }
        public bool CarregandoRankingRepresentantes { get; set; }
        public IList<EntidadeValor> RankingClientes { get; set; }
        public IList<EntidadeValor> RankingProdutos { get; set; }
        public IList<EntidadeValor> RankingRepresentantes { get; set; }
        public bool RankingClientesVisivel { get; private set; }
        public bool RankingProdutosVisivel { get; private set; }
        public bool RankingRepresentantesVisivel { get; private set; }
        public bool TabelaMaioresVendasVisivel { get; set; }
        public bool CarregandoTabelaMaioresVendas { get; set; }
        public IEnumerable<EntidadeValor> TabelaMaioresVendas { get; set; }
        public float PercentualMaximoRankingTabela { get; private set; }
        public ColunaTotal ColunaTotalEntidade { get; private set; }
        public ColunaTotal ColunaClienteEntidade { get; private set; }
        public ColunaTotal ColunaClienteValor { get; private set; }
        public float PercentualMaximoRankingCliente { get; private set; }
        public bool ClientePercentualVisivel { get; private set; }
        public ColunaTotal ColunaProdutoEntidade { get; private set; }
        public ColunaTotal ColunaProdutoValor { get; private set; }
        public float PercentualMaximoRankingProduto { get; private set; }
        public bool ProdutoPercentualVisivel { get; private set; }
        public ColunaTotal ColunaRepresentanteEntidade { get; private set; }
        public ColunaTotal ColunaRepresentanteValor { get; private set; }
        public float PercentualMaximoRankingRepresentante { get; private set; }
        public bool RepresentantePercentualVisivel { get; private set; }
        public string DescricaoQuantidadeMes { get; set; }
        public string DescricaoRankingClientes { get; set; }
        public string DescricaoRankingProdutos { get; set; }
        public string DescricaoRankingRepresentantes { get; set; }
        public string DescricaoBotaoListarTodos { get; set; }
        public bool CarregandoHistorico { get; set; }
        public IEnumerable<PeriodoEvolucao> TabelaEvolucaoDiaria { get; set; }
        public IEnumerable<PeriodoEvolucao> TabelaEvolucaoMensal { get; set; }
        public IEnumerable<PeriodoEvolucao> TabelaEvolucaoBimestral { get; set; }
        public IEnumerable<PeriodoEvolucao> TabelaEvolucaoTrimestral { get; set; }
        public IEnumerable<PeriodoEvolucao> TabelaEvolucaoSemestral { get; set; }
        public IEnumerable<PeriodoEvolucao> TabelaEvolucaoAnual { get; set; }
        public Style EstiloColunaValor { get; set; }
        public bool PermiteCompartilhar { get; private set; }

        /// <summary>
        /// Each export or copy property builds a new delegate on every read, so the view always
        /// calls the matching private method or grid.
        /// </summary>
        public Func<string, Task> CreateExcelFileMaioresVendas => SaveExcelFileMaioresVendas;
        public Action CopiarConteudoMaioresVendas => () => _dataGridMaioresVendas.Copiar();
        public string NomeCompartilhamentoMaioresVendas => "Ranking de " + DescricaoTipoPlural + " com maiores vendas";
        public Func<string, Task> CreateExcelFileMaioresClientes => SaveExcelFileMaioresClientes;
        public Action CopiarConteudoMaioresClientes => () => _dataGridMaioresClientes.Copiar();
        public string NomeCompartilhamentoMaioresClientes => "Ranking de " + DescricaoTipoSigla + " por cliente";
        public Func<string, Task> CreateExcelFileMaioresProdutos => SaveExcelFileMaioresProdutos;
        public Action CopiarConteudoMaioresProdutos => () => _dataGridMaioresProdutos.Copiar();
        public string NomeCompartilhamentoMaioresProdutos => "Ranking de " + DescricaoTipoSigla + " por produto";
        public Func<string, Task> CreateExcelFileMaioresRepresentantes => SaveExcelFileMaioresRepresentantes;
        public Action CopiarConteudoMaioresRepresentantes => () => _dataGridMaioresRepresentantes.Copiar();
        public string NomeCompartilhamentoMaioresRepresentantes => "Ranking de " + DescricaoTipoSigla + " por representante";

        public bool GraficoHistoricoVisivel { get; set; }
        public bool PermiteGraficoDiario { get; set; }
        public bool PermiteGraficoMensal { get; set; }
        public eTipoPeriodo TipoGraficoHistorico { get; set; }
        public async void OnTipoGraficoHistoricoChanged()
        {
            try
            {
                await AtualizaHistoricoAsync();
            }
            catch { }
        }
        public ChartValues<ValorGraficoHistorico> ValoresGrafico { get; set; } = new ChartValues<ValorGraficoHistorico>();
        /// <summary>
        /// Formats chart axis values with the selected element's own format. It returns an empty
        /// string while no element is selected.
        /// </summary>
        public Func<double, string> YFormatter => (double value) => ElementoSelecionado?.FormatoTotal(value) ?? "";
        public string[] Labels { get; set; }
        public decimal ValorMinimoGrafico { get; set; }
        public bool GraficoValorTotal { get; set; }
        #endregion
        #region Totais
        public TotaisParams TotaisParams { get; private set; }

        #endregion
        /// <summary>
        /// Only virtualDatabase is required; a null database throws ArgumentNullException. The
        /// grids can be null as long as the copy and export actions are not used. Recommendations
        /// are loaded here so they are ready before LoadDataAsync builds the menu.
        /// </summary>
        public DashboardVendasViewModel(VirtualDatabase.DataModel.Database virtualDatabase, bool permiteExportar, DataGrid dataGridMaioresVendas, DataGrid dataGridMaioresClientes, DataGrid dataGridMaioresProdutos, DataGrid dataGridMaioresRepresentantes)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));
            VirtualDatabase = virtualDatabase;
            PermiteCompartilhar = permiteExportar;
            _dataGridMaioresVendas = dataGridMaioresVendas;
            _dataGridMaioresClientes = dataGridMaioresClientes;
            _dataGridMaioresProdutos = dataGridMaioresProdutos;
            _dataGridMaioresRepresentantes = dataGridMaioresRepresentantes;

            CarregaRecomendacoes();
        }

        /// <summary>
        /// Closes the current usage period in the recommendations manager. Use it when the screen
        /// is left, so the last opened type is stored.
        /// </summary>
        public void AtualizaMaisUsados()
        {
            _sugestoesManager?.FinalizaUsoTipo();
        }
        /// <summary>
        /// Entry point after construction. It does nothing when the database has no sales. A fresh
        /// GUID becomes the radio group name, so the menu's radio buttons are grouped apart from
        /// those of any other dashboard instance.
        /// </summary>
        public async Task LoadDataAsync()
        {
            if (VirtualDatabase is null || VirtualDatabase.Vendas.Any() == false)
                return;

            NomeGrupoRadioMenu = Guid.NewGuid().ToString();
            await CarregaMenuAsync();
            await SelecionaMenuPadraoAsync();
        }

        /// <summary>
        /// If the requested dashboard is by value but the database holds no values, it falls back
        /// to quantity. The AtualizaValoresAsync call then only selects a default menu item,
        /// because ItemMenuSelecionado is still null at this point.
        /// </summary>
        private async Task SelecionaMenuPadraoAsync()
        {
            if (TipoDashboard == eTipoSelecao.Valor)
                TipoDashboard = VirtualDatabase.PossuiValor ? eTipoSelecao.Valor : eTipoSelecao.Quantidade;

            await AtualizaValoresAsync();
        }

        /// <summary>
        /// The callback handed to the manager writes the updated list of most-used types back into
        /// the user preferences and saves them. The manager decides when to call it.
        /// </summary>
        private void CarregaRecomendacoes()
        {
            List<TipoTempo> tiposHistorico = Preferencias.GetPreferencias().Desempenho_HistoricoEKPIs_TiposMaisUsados;
            _sugestoesManager = new TiposRecomendacoesManager(tiposHistorico, (tipos) =>
            {
                var preferencias = Preferencias.GetPreferencias();
                preferencias.Desempenho_HistoricoEKPIs_TiposMaisUsados = tipos;
                preferencias.Salvar();
            }, Serilog.Log.Logger);
            Sugestoes = _sugestoesManager.GetRecomendados(5);
        }

        /// <summary>
        /// Builds the menu on a worker thread, because it computes a formatted total for every
        /// element.
        /// </summary>
        private async Task CarregaMenuAsync()
        {
            await Task.Run(() =>
            {
                // TipoOperacao is always left out of the menu. The category list is empty, so no
                // category is filtered out at present.
                PopupSelecao.eTipoSelecao[] tiposANaoExibir = [PopupSelecao.eTipoSelecao.TipoOperacao];
                eCategoriaElemento[] categoriasANaoExibir = [];

                var itensMenu = ElementoFactory.GetElementos(VirtualDatabase)
                .Where(tipo => tipo.PossuiAcesso && categoriasANaoExibir.Contains(tipo.CategoriaElemento) == false && tiposANaoExibir.Contains(tipo.TipoElemento) == false)
                .Select(tipo => new ItemMenu()
                {
                    Nome = tipo.NomePlural,
                    ValorFormatado = tipo.FormatoTotal(tipo.GetTotal()),
                    Icone = tipo.Icone,
                    TipoSelecao = tipo.TipoElemento,
                    Categoria = tipo.CategoriaElemento.GetDescription(),
                    Descricao = tipo.Descricao
                })
                .ToArray();

                // Maps the top five recommended types to their menu entries. Types with no entry,
                // for example because the user lacks access, are dropped. The copies go in a "Mais
                // usados" group and are marked not searchable, so GetElementoSelecionado skips
                // them. If the manager is null, this group is empty.
                IEnumerable<ItemMenu> itensMaisUsados = _sugestoesManager?.GetRecomendados(5)
                    .Select(x => itensMenu.FirstOrDefault(i => i.TipoSelecao == x))
                    .Where(x => x != null)
                    .Select(x => new ItemMenu()
                    {
                        Nome = x.Nome,
                        ValorFormatado = x.ValorFormatado,
                        Icone = x.Icone,
                        TipoSelecao = x.TipoSelecao,
                        Categoria = "Mais usados",
                        Descricao = x.Descricao,
                        Pesquisavel = false
                    }) ?? Array.Empty<ItemMenu>();

                // The recommended copies are placed ahead of the full list, so the most-used group
                // appears first in the menu.
                ItensMenu = itensMaisUsados.Union(itensMenu).ToArray();
            });
        }
        /// <summary>
        /// Picks the default item in three steps: the searchable entry for TipoDashboard, then the
        /// first searchable entry that is Valor, Quantidade or Cliente, and finally the first item
        /// of any kind. First throws if ItensMenu is empty.
        /// </summary>
        private ItemMenu GetElementoSelecionado()
        {
            // Define o seletor.
            var dashboard = ItensMenu.Where(x => x.Pesquisavel).FirstOrDefault(x => x.TipoSelecao == TipoDashboard);
            if (dashboard != null)
                return dashboard;

            PopupSelecao.eTipoSelecao[] primeirasOpcoes = [PopupSelecao.eTipoSelecao.Valor, PopupSelecao.eTipoSelecao.Quantidade, PopupSelecao.eTipoSelecao.Cliente];

            // The match follows the menu's order, not the order of primeirasOpcoes. If Cliente
            // comes before Valor in ItensMenu, Cliente is chosen.
            dashboard = ItensMenu.Where(x => x.Pesquisavel).FirstOrDefault(x => primeirasOpcoes.Contains(x.TipoSelecao));
            if (dashboard != null)
                return dashboard;

            return ItensMenu.First();
        }

        /// <summary>
        /// Refreshes the totals shown in the menu and the current dashboard at the same time, for
        /// example after the data changes. It does nothing when there are no sales.
        /// </summary>
        public async Task AtualizaDashboard()
        {
            if (SemResultados())
                return;

            await Task.WhenAll(new List<Task>
            {
                AtualizaTotaisMenu(),
                AtualizaValoresAsync(),
            });
        }

        /// <summary>
        /// Recomputes every menu entry, including the "Mais usados" copies, with a fresh element
        /// built from the current database. It only updates ValorFormatado and does not rebuild the
        /// list.
        /// </summary>
        private async Task AtualizaTotaisMenu()
        {
            await Task.Run(() =>
            {
                foreach (var tipo in ItensMenu)
                {
                    var elemento = ElementoFactory.GetElemento(tipo.TipoSelecao, VirtualDatabase);
                    tipo.ValorFormatado = elemento.FormatoTotal(elemento.GetTotal());
                }
            });
        }
        private bool SemResultados()
        {
            if (VirtualDatabase is null)
                return true;

            return VirtualDatabase.Vendas.Any() == false;
        }
        /// <summary>
        /// Both guards make this a no-op without data. When nothing is selected it only chooses a
        /// default item and returns; the full load happens on the next call.
        /// </summary>
        private async Task AtualizaValoresAsync()
        {
            if (VirtualDatabase is null || VirtualDatabase.Vendas.Any() == false)
                return;

            if (ItemMenuSelecionado == null)
            {
                ItemMenuSelecionado = GetElementoSelecionado();
                // OnItemMenuSelecionadoChanged é chamado após.
                return;
            }

            // All loading flags are raised before anything starts, so every panel shows its
            // loading state. Each part lowers its own flag when it finishes.
            ConteudoVisivel = true;
            CarregandoHistorico = true;
            CarregandoTotais = true;
            CarregandoRankingClientes = true;
            CarregandoRankingProdutos = true;
            CarregandoRankingRepresentantes = true;
            CarregandoTabelaMaioresVendas = true;

            // A new element is built from the factory on each load, so it reflects the current
            // database and filters.
            ElementoSelecionado = ElementoFactory.GetElemento(ItemMenuSelecionado.TipoSelecao, VirtualDatabase);
            AtualizaDescricoesEAjudas();

            // The history is awaited before the other parts start, because it may change
            // TipoGraficoHistorico. The totals load next, because the rankings divide by
            // ValorTotal, and then the rankings and top sales table load in parallel.
            await AtualizaHistoricoAsync();

            await AtualizaTotaisAsync();

            await Task.WhenAll(new List<Task>()
            {
                AtualizaRankingsAsync(),
                AtualizaTabelaMaioresVendasAsync()
            });
        }

        /// <summary>
        /// Sets the titles and descriptions that depend on the selected element. It must run before
        /// the rankings and the share names read DescricaoTipoPlural or DescricaoTipoSigla.
        /// </summary>
        private void AtualizaDescricoesEAjudas()
        {
            TituloModulo = "Análise de " + ElementoSelecionado.NomePlural;

            DescricaoTipoSingular = ElementoSelecionado.NomeSingular;
            DescricaoTipoPlural = ElementoSelecionado.NomePlural;
            DescricaoTipoSigla = ElementoSelecionado.Sigla;
            Icone = ElementoSelecionado.Icone;
            string GetDescricaoQuantidadeMes(string descricaoPlural)
            {
                return "Evolução de " + descricaoPlural.ToLower() + " por mês.";
            }
            DescricaoQuantidadeMes = GetDescricaoQuantidadeMes(ElementoSelecionado.NomePlural);
            DescricaoBotaoListarTodos = "Listar todo(as) " + ElementoSelecionado.NomePlural;
        }

        /// <summary>
        /// Builds the periods to compare and asks EvolucaoServices for their values together with
        /// the prior-period and prior-year values. Only the daily case uses the selected dates. The
        /// other cases cover the whole PeriodoPermitido, whatever dates are selected.
        /// </summary>
        private IEnumerable<EvolucaoItemComAno> GetEvolucaoItens(eTipoPeriodo tipoGraficoHistorico)
        {
            switch (tipoGraficoHistorico)
            {
                case eTipoPeriodo.Diario:
                    // The day range starts one day before the selected start, unless the selected
                    // start is already the first permitted date. For example, with 10 March to 12
                    // March selected and a permitted range that starts on 1 January, the range
                    // begins on 9 March. If 10 March were the permitted start, it would begin on
                    // 10 March.
                    var dias = (VirtualDatabase.DataInicialSelecionada == VirtualDatabase.PeriodoPermitido.Inicial ? VirtualDatabase.DataInicialSelecionada : VirtualDatabase.DataInicialSelecionada.AddDays(-1))
                        .RangeDias(VirtualDatabase.DataFinalSelecionada).Select(x => new Dia(x)).ToArray();

                    return EvolucaoServices.GetEvolucaoComAno(VirtualDatabase, dias, ElementoSelecionado);
                case eTipoPeriodo.Mensal:
                    return EvolucaoServices.GetEvolucaoComAno(VirtualDatabase, Mes.GetMeses(VirtualDatabase.PeriodoPermitido).ToArray(), ElementoSelecionado);
                case eTipoPeriodo.Bimestral:
                    return EvolucaoServices.GetEvolucaoComAno(VirtualDatabase, Bimestre.GetBimestres(VirtualDatabase.PeriodoPermitido).ToArray(), ElementoSelecionado);
                case eTipoPeriodo.Trimestral:
                    return EvolucaoServices.GetEvolucaoComAno(VirtualDatabase, Trimestre.GetTrimestres(VirtualDatabase.PeriodoPermitido).ToArray(), ElementoSelecionado);
                case eTipoPeriodo.Semestral:
                    return EvolucaoServices.GetEvolucaoComAno(VirtualDatabase, Semestre.GetSemestres(VirtualDatabase.PeriodoPermitido.Inicial, VirtualDatabase.PeriodoPermitido.Final).ToArray(), ElementoSelecionado);
                case eTipoPeriodo.Anual:
                    return EvolucaoServices.GetEvolucaoComAno(VirtualDatabase, Ano.GetAnos(VirtualDatabase.PeriodoPermitido).ToArray(), ElementoSelecionado);
                default:
                    throw new Exception("Tipo de período não encontrado");
            }
        }


        #region Gráfico

        /// <summary>
        /// Elements without history hide the chart and stop here. Otherwise the allowed
        /// granularities are recalculated from the selected dates before the current chart type is
        /// checked.
        /// </summary>
        private async Task AtualizaHistoricoAsync()
        {
            if (ElementoSelecionado.PermiteHistorico == false)
            {
                GraficoHistoricoVisivel = false;
                CarregandoHistorico = false;
                return;
            }

            defineIntervalos();

            // If the current type is no longer allowed, only TipoGraficoHistorico is changed and
            // the method returns with CarregandoHistorico still true. The change runs
            // OnTipoGraficoHistoricoChanged, which calls this method again with the valid type and
            // does the actual load.
            if (TipoGraficoVálido() == false)
            {
                TipoGraficoHistorico = DefineTipoDegráfico();
                return;
            }

            // The list is built on a worker thread. It is materialized once, because both the
            // chart and the table read it.
            var evolucaoItens = await Task.Run(() => GetEvolucaoItens(TipoGraficoHistorico).ToList());

            AtualizaGrafico(evolucaoItens);
            AtualizaTabelas(evolucaoItens);

            GraficoHistoricoVisivel = true;
            CarregandoHistorico = false;
        }

        /// <summary>
        /// Daily and monthly types are valid only while the selected range allows them. The
        /// bimonthly, quarterly, semiannual and annual types are always valid.
        /// </summary>
        private bool TipoGraficoVálido()
        {
            if (TipoGraficoHistorico == eTipoPeriodo.Diario && PermiteGraficoDiario)
                return true;

            if (TipoGraficoHistorico == eTipoPeriodo.Mensal && PermiteGraficoMensal)
                return true;

            if (TipoGraficoHistorico == eTipoPeriodo.Bimestral)
                return true;
            if (TipoGraficoHistorico == eTipoPeriodo.Trimestral)
                return true;
            if (TipoGraficoHistorico == eTipoPeriodo.Semestral)
                return true;
            if (TipoGraficoHistorico == eTipoPeriodo.Anual)
                return true;

            return false;
        }

        /// <summary>
        /// Returns the finest granularity the range allows. A 45-day range gives Diario, a 400-day
        /// range gives Mensal, and a 2500-day range gives Anual.
        /// </summary>
        private eTipoPeriodo DefineTipoDegráfico()
        {
            if (PermiteGraficoDiario)
                return eTipoPeriodo.Diario;
            if (PermiteGraficoMensal)
                return eTipoPeriodo.Mensal;
            return eTipoPeriodo.Anual;
        }

        /// <summary>
        /// Counts whole days between the selected dates. For example, 1 January to 11 April of a
        /// non-leap year gives 100, which still allows the daily chart; 101 days or more allows
        /// only the monthly chart, and more than 2000 days allows neither.
        /// </summary>
        private void defineIntervalos()
        {
            int difDias = VirtualDatabase.DataFinalSelecionada.Subtract(VirtualDatabase.DataInicialSelecionada).Days;
            PermiteGraficoDiario = difDias <= 100;
            PermiteGraficoMensal = difDias <= 2000;
        }

        /// <summary>
        /// A missing prior-period or prior-year value is plotted as 0.
        /// </summary>
        private void AtualizaGrafico(List<EvolucaoItemComAno> evolucaoItens)
        {
            var valoresGrafico = evolucaoItens.Select(x => new ValorGraficoHistorico(ElementoSelecionado.NomePlural, (double)x.Valor, x.Periodo, (double)(x.ValorAnterior ?? 0), x.PeriodoAnterior, (double)(x.ValorAnoAnterior ?? 0), x.PeriodoAnoAnterior, ElementoSelecionado.FormatoTotal));

            // The existing ChartValues instance is cleared and refilled rather than replaced, so
            // the chart bound to it keeps the same collection.
            ValoresGrafico.Clear();
            ValoresGrafico.AddRange(valoresGrafico);
            Labels = valoresGrafico.Select(v => v.Periodo.ToString()).ToArray();

            // The axis minimum stays at 0 unless some value is negative. Values 5, -3 and 8 give
            // -3; values 5 and 8 give 0. An empty list also gives 0.
            double minimoGrafico = valoresGrafico.Any() ? valoresGrafico.Min(v => v.Valor) : 0;
            ValorMinimoGrafico = minimoGrafico < 0 ? (decimal)minimoGrafico : 0;
        }

        /// <summary>
        /// The raw prior values keep their null, but their formatted text shows the value 0. The
        /// result is lazy and is read again each time the table is enumerated.
        /// </summary>
        private IEnumerable<PeriodoEvolucao> GetPeriodoEvolucao(IEnumerable<EvolucaoItemComAno> evolucaoItems)
        {
            return evolucaoItems.Select(x => new PeriodoEvolucao(x.Periodo, x.Valor, ElementoSelecionado.FormatoTotal((double)x.Valor), x.ValorAnterior, ElementoSelecionado.FormatoTotal((double)(x.ValorAnterior ?? 0)), x.Evolucao, x.ValorAnoAnterior, ElementoSelecionado.FormatoTotal((double)(x.ValorAnoAnterior ?? 0)), x.EvolucaoAnoAnterior));
        }

        /// <summary>
        /// Only the table for the current chart type is replaced. Tables of other granularities
        /// keep what they held from earlier loads.
        /// </summary>
        private void AtualizaTabelas(List<EvolucaoItemComAno> evolucaoItens)
        {
            EstiloColunaValor = ElementoSelecionado.GetEstiloColuna();

            switch (TipoGraficoHistorico)
            {
                case eTipoPeriodo.Diario:
                    TabelaEvolucaoDiaria = GetPeriodoEvolucao(evolucaoItens);
                    break;
                case eTipoPeriodo.Mensal:
                    TabelaEvolucaoMensal = GetPeriodoEvolucao(evolucaoItens);
                    break;
                case eTipoPeriodo.Bimestral:
                    TabelaEvolucaoBimestral = GetPeriodoEvolucao(evolucaoItens);
                    break;
                case eTipoPeriodo.Trimestral:
                    TabelaEvolucaoTrimestral = GetPeriodoEvolucao(evolucaoItens);
                    break;
                case eTipoPeriodo.Semestral:
                    TabelaEvolucaoSemestral = GetPeriodoEvolucao(evolucaoItens);
                    break;
                case eTipoPeriodo.Anual:
                    TabelaEvolucaoAnual = GetPeriodoEvolucao(evolucaoItens);
                    break;
                default:
                    throw new Exception("Tipo não suportado");
            }
        }

        #endregion
        #region Totais
        private void LimpaValores()
        {
            ValorTotal = 0;
        }

        /// <summary>
        /// ValorTotal is computed on a worker thread. TotaisParams is then replaced with a new
        /// instance after the await, so the totals view gets a new object with the new total.
        /// </summary>
        private async Task AtualizaTotaisAsync()
        {
            await Task.Run(() =>
            {
                CarregandoTotais = true;
                ValorTotal = ElementoSelecionado.GetTotal();
                CarregandoTotais = false;
            });

            TotaisParams = new Totais.TotaisParams()
            {
                ElementoSelecionado = ElementoSelecionado,
                VirtualDatabase = VirtualDatabase,
                ValorTotal = ValorTotal
            };
        }

        #endregion
        #region Rankings

        /// <summary>
        /// The three rankings run in parallel. Each one decides for itself whether it applies to
        /// the selected element.
        /// </summary>
        private async Task AtualizaRankingsAsync()
        {
            await Task.WhenAll(new List<Task>()
            {
                AtualizaRankingClientesAsync(),
                AtualizaRankingProdutosAsync(),
                AtualizaRankingRepresentantesAsync(),
            });
        }

        /// <summary>
        /// The client ranking is skipped when the selected element is the client itself, a client
        /// category or a client characteristic, since ranking clients by themselves is not useful.
        /// </summary>
        private async Task AtualizaRankingClientesAsync()
        {
            if (ElementoSelecionado.TipoElemento == eTipoSelecao.Cliente || ElementoSelecionado.CategoriaElemento == eCategoriaElemento.Cliente || ElementoSelecionado.CategoriaElemento == eCategoriaElemento.CaracteristicaDeCliente)
            {
                RankingClientesVisivel = false;
                return;
            }

            await Task.Run(() =>
            {
                // Keeps the top 50 clients. Each share is the client's value divided by
                // ValorTotal: 2,500 out of 10,000 gives 0.25.
                RankingClientes = RankingServices.GetRanking(eTipoSelecao.Cliente, ElementoSelecionado.TipoElemento, VirtualDatabase)
                    .Take(50)
                    .Select(x => new EntidadeValor(x.Item1, x.Item2, ElementoSelecionado.FormatoTotal((double)x.Item2), Convert.ToSingle((double)x.Item2 / ValorTotal)))
                    .ToList();

                ColunaClienteEntidade = new ColunaTotal("Cliente", "");
                ColunaClienteValor = new ColunaTotal(ElementoSelecionado.NomePlural, "", ElementoSelecionado.EstiloTotalColuna, eCorDestaque.Valor);

                // DefaultIfEmpty yields one null for an empty ranking, which maps to 0, so Max
                // never runs on an empty sequence.
                PercentualMaximoRankingCliente = RankingClientes.DefaultIfEmpty().Max(x => x?.Percentual ?? 0);
                CarregandoRankingClientes = false;
                ClientePercentualVisivel = RankingServices.PossuiPercentual(new Cliente(VirtualDatabase), ElementoSelecionado);
                // The ranking stays hidden when it has no rows.
                RankingClientesVisivel = RankingClientes?.Any() ?? false;
            });
        }

        /// <summary>
        /// Same flow as the client ranking. It is skipped for the product itself, the product
        /// category and product characteristics.
        /// </summary>
        private async Task AtualizaRankingProdutosAsync()
        {
            if (ElementoSelecionado.TipoElemento == eTipoSelecao.Produto || ElementoSelecionado.CategoriaElemento == eCategoriaElemento.Produto || ElementoSelecionado.CategoriaElemento == eCategoriaElemento.CaracteristicaDeProduto)
            {
                RankingProdutosVisivel = false;
                return;
            }

            await Task.Run(() =>
            {
                RankingProdutos = RankingServices.GetRanking(eTipoSelecao.Produto, ElementoSelecionado.TipoElemento, VirtualDatabase)
                    .Take(50)
                    .Select(x => new EntidadeValor(x.Item1, x.Item2, ElementoSelecionado.FormatoTotal((double)x.Item2), Convert.ToSingle((double)x.Item2 / ValorTotal)))
                    .ToList();

                ColunaProdutoEntidade = new ColunaTotal("Produto", "");
                ColunaProdutoValor = new ColunaTotal(ElementoSelecionado.NomePlural, "", ElementoSelecionado.EstiloTotalColuna, eCorDestaque.Valor);

                PercentualMaximoRankingProduto = RankingProdutos.DefaultIfEmpty().Max(x => x?.Percentual ?? 0);
                CarregandoRankingProdutos = false;
                ProdutoPercentualVisivel = RankingServices.PossuiPercentual(new Produto(VirtualDatabase), ElementoSelecionado);
                RankingProdutosVisivel = RankingProdutos?.Any() ?? false;
            });
        }

        /// <summary>
        /// Same flow as the other rankings, but it is skipped only when the selected element is the
        /// representative itself. Categories are not checked here.
        /// </summary>
        private async Task AtualizaRankingRepresentantesAsync()
        {
            if (ElementoSelecionado.TipoElemento == eTipoSelecao.Representante)
            {
                RankingRepresentantesVisivel = false;
                return;
            }

            await Task.Run(() =>
            {
                RankingRepresentantes = RankingServices.GetRanking(eTipoSelecao.Representante, ElementoSelecionado.TipoElemento, VirtualDatabase)
                    .Take(50)
                    .Select(x => new EntidadeValor(x.Item1, x.Item2, ElementoSelecionado.FormatoTotal((double)x.Item2), Convert.ToSingle((double)x.Item2 / ValorTotal)))
                    .ToList();

                ColunaRepresentanteEntidade = new ColunaTotal("Representante", "");
                ColunaRepresentanteValor = new ColunaTotal(ElementoSelecionado.NomePlural, "", ElementoSelecionado.EstiloTotalColuna, eCorDestaque.Valor);

                // An empty ranking gives a maximum share of 0.
                PercentualMaximoRankingRepresentante = RankingRepresentantes.Any() ? RankingRepresentantes.Max(x => x.Percentual) : 0;
                CarregandoRankingRepresentantes = false;
                RepresentantePercentualVisivel = RankingServices.PossuiPercentual(new Representante(VirtualDatabase), ElementoSelecionado);
                RankingRepresentantesVisivel = RankingRepresentantes?.Any() ?? false;
            });
        }
        #endregion
        #region Tabela - Maiores Vendas dos períodos

        /// <summary>
        /// Shown only when the database holds values and the element allows filtering by data.
        /// Otherwise the previous TabelaMaioresVendas is kept but hidden.
        /// </summary>
        private async Task AtualizaTabelaMaioresVendasAsync()
        {
            await Task.Run(() =>
            {
                TabelaMaioresVendasVisivel = VirtualDatabase.PossuiValor && ElementoSelecionado.PermiteFiltroDados;

                if (TabelaMaioresVendasVisivel)
                {
                    // Ranks the selected element's entries by sales value, not by the selected
                    // measure. Shares are therefore taken over the total of the Valor element
                    // rather than over ValorTotal.
                    var elementoValor = new Valor(VirtualDatabase);
                    float total = (float)elementoValor.GetTotal();

                    TabelaMaioresVendas = RankingServices.GetRanking(ElementoSelecionado.TipoElemento, elementoValor.TipoElemento, VirtualDatabase)
                        .Take(50)
                        .Select(x => new EntidadeValor(x.Item1, x.Item2, elementoValor.FormatoTotal((double)x.Item2), (float)x.Item2 / total));

                    ColunaTotalEntidade = new ColunaTotal(ElementoSelecionado.NomePlural, "");
                    PercentualMaximoRankingTabela = TabelaMaioresVendas.Any() ? TabelaMaioresVendas.Max(x => x.Percentual) : 0;
                }
                CarregandoTabelaMaioresVendas = false;
            });
        }

        #endregion
        #region Auxiliares

        private bool EstaAtivoNoBanco(eTipo tipo)
        {
            return VirtualDatabase.Tipos.First(x => x.TipoColuna == tipo).Ativo;
        }

        private int GetPeriodoDeVendasEmDiasUteis()
        {
            var periodoMenor = VirtualDatabase.Vendas.Min(v => v.Emissao);
            var periodoMaior = VirtualDatabase.Vendas.Max(v => v.Emissao);

            return periodoMenor.DiasUteisAte(periodoMaior);
        }

        #endregion
        #region Método para exportar para excel dos datagrid

        /// <summary>
        /// Each export throws ArgumentNullException when its grid is null. It converts the bound
        /// rows into a DataTable using that grid, writes the file at the given path and disposes
        /// the table after the save.
        /// </summary>
        private async Task SaveExcelFileMaioresVendas(string caminho)
        {
            ArgumentNullException.ThrowIfNull(_dataGridMaioresVendas, nameof(_dataGridMaioresVendas));
            using DataTable dataTable = _dataGridMaioresVendas.ToDataTable(TabelaMaioresVendas.ToList());
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }

        private async Task SaveExcelFileMaioresClientes(string caminho)
        {
            ArgumentNullException.ThrowIfNull(_dataGridMaioresClientes, nameof(_dataGridMaioresClientes));
            using DataTable dataTable = _dataGridMaioresClientes.ToDataTable(RankingClientes.ToList());
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }

        private async Task SaveExcelFileMaioresProdutos(string caminho)
        {
            ArgumentNullException.ThrowIfNull(_dataGridMaioresProdutos, nameof(_dataGridMaioresProdutos));
            using DataTable dataTable = _dataGridMaioresProdutos.ToDataTable(RankingProdutos.ToList());
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }
        private async Task SaveExcelFileMaioresRepresentantes(string caminho)
        {
            ArgumentNullException.ThrowIfNull(_dataGridMaioresRepresentantes, nameof(_dataGridMaioresRepresentantes));
            using DataTable dataTable = _dataGridMaioresRepresentantes.ToDataTable(RankingRepresentantes.ToList());
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }
        #endregion

    }
}
