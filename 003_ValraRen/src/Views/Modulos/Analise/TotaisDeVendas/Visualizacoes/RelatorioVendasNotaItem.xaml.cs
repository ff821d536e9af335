/*
 * Shows sales at invoice-item level in a data grid. Rows are loaded from the given Database on a
 * worker thread, kept as a full list, and copied into a visible list that search narrows. Each
 * time the visible list changes, CarregaTotais rebuilds one ColunaTotal header per column from
 * sums, distinct counts, a date range and derived averages, skipping measures the Database flags
 * say it lacks. On Loaded the control loads the rows, then sets column visibility from the same
 * flags, then shows the grid; percentage columns also need ExibeColunasPercentual. Clipboard, CSV
 * and Excel export all read the grid, and Excel export uses the visible rows.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    public partial class RelatorioVendasNotaItem : UserControl, IRelatorioVendas, INotifyPropertyChanged
    {
        #region Propriedades

        /// <summary>
        /// Source of the rows, the measure flags (PossuiValor, PossuiQuilos and so on) and the type
        /// labels; loading, totals and column visibility all read it.
        /// </summary>
        private readonly Database _virtualDatabase;
        /// <summary>
        /// Assigned in the constructor, which runs on the UI thread, so Progress&lt;T&gt; posts
        /// each report back through that thread's context and Progresso_ProgressChanged can set
        /// Progresso while the list loads on a worker thread.
        /// </summary>
        private readonly Progress<double> _progresso = null;

        /// <summary>
        /// Full result of the last load. Busca filters from this list rather than from the visible
        /// one, so each search starts from all rows, and CarregaTotais compares counts against it.
        /// </summary>
        private List<RelatorioVendasNotaItemList> _repositorio = new List<RelatorioVendasNotaItemList>();

        /// <summary>
        /// Last fraction reported during loading; reset to 0 at the start of each AtualizaAsync.
        /// </summary>
        public double Progresso { get; set; }
        /// <summary>
        /// True only from the start of AtualizaAsync until totals are rebuilt; if loading throws,
        /// it stays true.
        /// </summary>
        public bool Carregando { get; private set; }
        /// <summary>
        /// Always a separate list from _repositorio, built with ToList, so reassigning it in Busca
        /// never changes the full list.
        /// </summary>
        public List<RelatorioVendasNotaItemList> RepositorioVisivel { get; private set; } = new();
        /// <summary>
        /// Set true only after the first load and the column setup in UserControl_Loaded.
        /// </summary>
        public bool DataGridVisivel { get; set; }

        #region Funcionalidades

        private DataGridClipboardCopyMode _tipoCopiaDatagrid = DataGridClipboardCopyMode.None;
        /// <summary>
        /// Copy mode is chosen once in the constructor: IncludeHeader when export is allowed,
        /// otherwise None, which turns grid copying off. The guard skips the assignment when the
        /// value is unchanged.
        /// </summary>
        public DataGridClipboardCopyMode TipoCopiaDatagrid
        {
            get { return _tipoCopiaDatagrid; }
            set
            {
                if (_tipoCopiaDatagrid == value)
                    return;

                _tipoCopiaDatagrid = value;
            }
        }
        #endregion

        #region Colunas

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        /// <summary>
        /// Header for each grid column, rebuilt by CarregaTotais. Measure headers whose Database
        /// flag is off are never assigned and stay null.
        /// </summary>
        public ColunaTotal NotaHeader { get; private set; }
        public ColunaTotal ProdutoHeader { get; private set; }
        public ColunaTotal ClienteHeader { get; private set; }
        public ColunaTotal EmissaoHeader { get; private set; }
        public ColunaTotal ValorHeader { get; private set; }
        public ColunaTotal ValorPercentualHeader { get; private set; }
        public ColunaTotal RentabilidadeHeader { get; private set; }
        public ColunaTotal RentabilidadePercentualHeader { get; private set; }
        public ColunaTotal QuantidadeHeader { get; private set; }
        public ColunaTotal QuantidadePercentualHeader { get; private set; }
        public ColunaTotal QuilosHeader { get; private set; }
        public ColunaTotal QuilosPercentualHeader { get; private set; }
        public ColunaTotal LitrosHeader { get; private set; }
        public ColunaTotal LitrosPercentualHeader { get; private set; }
        public ColunaTotal MetrosHeader { get; private set; }
        public ColunaTotal MetrosPercentualHeader { get; private set; }
        public ColunaTotal Valor1Header { get; private set; }
        public ColunaTotal Valor1PercentualHeader { get; private set; }
        public ColunaTotal Valor2Header { get; private set; }
        public ColunaTotal Valor2PercentualHeader { get; private set; }
        public ColunaTotal Valor3Header { get; private set; }
        public ColunaTotal Valor3PercentualHeader { get; private set; }
        public ColunaTotal Valor4Header { get; private set; }
        public ColunaTotal Valor4PercentualHeader { get; private set; }
        public ColunaTotal Valor5Header { get; private set; }
        public ColunaTotal Valor5PercentualHeader { get; private set; }
        public ColunaTotal PrecoMedioProdutoHeader { get; private set; }
        public ColunaTotal MargemHeader { get; private set; }
        public ColunaTotal FilialHeader { get; private set; }
        public ColunaTotal RegiaoHeader { get; private set; }
        public ColunaTotal CanalHeader { get; private set; }
        public ColunaTotal SegmentoHeader { get; private set; }
        public ColunaTotal CoringaHeader { get; private set; }

        /// <summary>
        /// Base visibility defaults to true. VisibilidadeColunas overwrites the measure and
        /// dimension flags after loading, while Nota, Produto, Cliente, Emissao and Quantidade stay
        /// visible.
        /// </summary>
        public bool NotaVisivel { get; private set; } = true;
        public bool ProdutoVisivel { get; private set; } = true;
        public bool ClienteVisivel { get; private set; } = true;
        public bool EmissaoVisivel { get; private set; } = true;
        public bool ValorVisivel { get; private set; } = true;
        /// <summary>
        /// Percentage columns are derived: each is shown only when its base column is shown and
        /// ExibeColunasPercentual is on. For example, ValorVisivel true with the switch at its
        /// default false keeps "% Valor" hidden.
        /// </summary>
        public bool ValorPercentualVisivel => ValorVisivel && ExibeColunasPercentual;
        public bool RentabilidadeVisivel { get; private set; } = true;
        public bool RentabilidadePercentualVisivel => RentabilidadeVisivel && ExibeColunasPercentual;
        public bool QuantidadeVisivel { get; private set; } = true;
        public bool QuantidadePercentualVisivel => QuantidadeVisivel && ExibeColunasPercentual;
        public bool QuilosVisivel { get; private set; } = true;
        public bool QuilosPercentualVisivel => QuilosVisivel && ExibeColunasPercentual;
        public bool LitrosVisivel { get; private set; } = true;
        public bool LitrosPercentualVisivel => LitrosVisivel && ExibeColunasPercentual;
        public bool MetrosVisivel { get; private set; } = true;
        public bool MetrosPercentualVisivel => MetrosVisivel && ExibeColunasPercentual;
        public bool Valor1Visivel { get; private set; } = true;
        public bool Valor1PercentualVisivel => Valor1Visivel && ExibeColunasPercentual;
        public bool Valor2Visivel { get; private set; } = true;
        public bool Valor2PercentualVisivel => Valor2Visivel && ExibeColunasPercentual;
        public bool Valor3Visivel { get; private set; } = true;
        public bool Valor3PercentualVisivel => Valor3Visivel && ExibeColunasPercentual;
        public bool Valor4Visivel { get; private set; } = true;
        public bool Valor4PercentualVisivel => Valor4Visivel && ExibeColunasPercentual;
        public bool Valor5Visivel { get; private set; } = true;
        public bool Valor5PercentualVisivel => Valor5Visivel && ExibeColunasPercentual;
        /// <summary>
        /// Average price depends only on Valor, since its total is Valor divided by Quantidade.
        /// </summary>
        public bool PrecoMedioProdutoVisivel => ValorVisivel;
        /// <summary>
        /// Margin needs both Valor and Rentabilidade, matching the condition that builds
        /// MargemHeader.
        /// </summary>
        public bool MargemVisivel => ValorVisivel && RentabilidadeVisivel;
        public bool FilialVisivel { get; private set; } = true;
        public bool RegiaoVisivel { get; private set; } = true;
        public bool CanalVisivel { get; private set; } = true;
        public bool SegmentoVisivel { get; private set; } = true;
        public bool CoringaVisivel { get; private set; } = true;

        /// <summary>
        /// Off by default, so every percentage column starts hidden.
        /// </summary>
        public bool ExibeColunasPercentual { get; set; } = false;

        #endregion

        public Model.eModulo TipoModulo => Model.eModulo.RelatorioVendas;
        public string Nome => "Relatório de vendas por item de nota";
        public eTipo TipoFiltro { get; private set; } = eTipo.Nenhum;
        public bool PermiteBusca => true;
        /// <summary>
        /// Checks the full list, not the visible one, so a search with no matches still reports a
        /// result, and null also counts as having one. Before the first load the list is empty, so
        /// this is false.
        /// </summary>
        public bool PossuiResultado => _repositorio == null || _repositorio.Any();

        private bool _painelVisivel = false;
        /// <summary>
        /// Stores the value behind a change guard; nothing shown reads it, and PossuiPainel reports
        /// no panel.
        /// </summary>
        public bool PainelVisivel
        {
            get => _painelVisivel;
            set
            {
                if (_painelVisivel == value) return;
                _painelVisivel = value;
            }
        }
        public bool PossuiPainel => false;

        #endregion

        /// <summary>
        /// Wires progress reporting before any load and sets the copy mode from permiteExportar.
        /// Loading itself waits for the Loaded event.
        /// </summary>
        public RelatorioVendasNotaItem(Database database, bool permiteExportar)
        {
            InitializeComponent();
            _virtualDatabase = database;
            _progresso = new Progress<double>();
            _progresso.ProgressChanged += Progresso_ProgressChanged;
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
        }

        private void Progresso_ProgressChanged(Object sender, Double e)
        {
            Progresso = e;
        }

        #region Métodos

        /// <summary>
        /// Reloads everything in order: resets progress, sets Carregando, fetches the list off the
        /// UI thread, replaces both lists, rebuilds totals, clears Carregando and raises
        /// DadosAtualizados. Any active search is dropped, because the visible list becomes a plain
        /// copy of the new rows. An exception from Lista propagates to the caller after Carregando
        /// was set true.
        /// </summary>
        public async Task AtualizaAsync()
        {
            Progresso = 0;
            Carregando = true;

            // ToList runs inside Task.Run, so the whole enumeration and its progress reports
            // happen on the worker thread.
            _repositorio = await Task.Run(() => RelatorioVendasNotaItemList.Lista(_virtualDatabase, _progresso).ToList());

            RepositorioVisivel = _repositorio.ToList();

            CarregaTotais();

            Carregando = false;

            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Works on the visible rows. possuiFiltros is true only when a search removed rows. With
        /// 120 rows and 30 kept, it is true and each percentage total sums the kept rows' own
        /// percentages. When every row matches, it is false and each percentage total is the
        /// literal 1.
        /// </summary>
        private void CarregaTotais()
        {
            var list = RepositorioVisivel;
            var possuiFiltros = RepositorioVisivel.Count != _repositorio.Count;

            // A measure the Database lacks totals 0 without reading the rows, and the same flags
            // skip its headers below.
            var totalValor = _virtualDatabase.PossuiValor ? list.Sum(r => r.Valor) : 0;
            var totalRentabilidade = _virtualDatabase.PossuiRentabilidade ? list.Sum(r => r.Rentabilidade) : 0;
            var totalValor1 = _virtualDatabase.PossuiValor1 ? list.Sum(v => v.Valor1) : 0;
            var totalValor2 = _virtualDatabase.PossuiValor2 ? list.Sum(v => v.Valor2) : 0;
            var totalValor3 = _virtualDatabase.PossuiValor3 ? list.Sum(v => v.Valor3) : 0;
            var totalValor4 = _virtualDatabase.PossuiValor4 ? list.Sum(v => v.Valor4) : 0;
            var totalValor5 = _virtualDatabase.PossuiValor5 ? list.Sum(v => v.Valor5) : 0;
            // Quantidade is always totaled; the average price below also uses it.
            var totalQuantidade = list.Sum(r => r.Quantidade);

            // Pedidos are distinct VendaID values, so item rows with VendaID 10, 10 and 11 count 2
            // and read "2 pedidos". A count of 0 also takes the plural, since only exactly 1 is
            // singular.
            var totalPedidos = list.Select(r => r.VendaID).Distinct().Count();
            var descricaoTextoPedido = totalPedidos == 1 ? "pedido" : "pedidos";
            NotaHeader = new ColunaTotal("Pedido", $"{totalPedidos.FormatAsNumeric()} {descricaoTextoPedido}");

            var totalProdutos = list.Select(r => r.Produto).Distinct().Count();
            // Unlike pedidos, the plural label is requested only above 1, so 0 and 1 both get the
            // Database's singular word.
            var descricaoProdutos = _virtualDatabase.DescricaoTipo(eTipo.Produto, totalProdutos > 1).ToLower();
            ProdutoHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Produto),
                                            $"{totalProdutos.FormatAsNumeric()} {descricaoProdutos}",
                                            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            var totalClientes = list.Select(r => r.Cliente).Distinct().Count();
            ClienteHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Cliente),
                                            $"{totalClientes.FormatAsNumeric()} {(totalClientes == 1 ? "cliente" : "clientes")}",
                                            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            // An empty list has no pedidos, so the guard skips Min and Max, which throw on an
            // empty sequence of non-nullable values; the header then reads just " à ".
            var emissaoMin = totalPedidos == 0 ? "" : string.Format("{0:dd/MM/yyyy}", list.Min(r => r.Emissao));
            var emissaoMax = totalPedidos == 0 ? "" : string.Format("{0:dd/MM/yyyy}", list.Max(r => r.Emissao));
            EmissaoHeader = new ColunaTotal("Emissão", $"{emissaoMin} à {emissaoMax}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            if (_virtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor", totalValor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                // Unfiltered, the total is fixed at 1 rather than summed, so the header shows the
                // whole as one hundred percent.
                var totalValorPercentual = possuiFiltros ? list.Sum(r => r.ValorPercentual) : 1;
                ValorPercentualHeader = new ColunaTotal("% Valor", totalValorPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiRentabilidade)
            {
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", totalRentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var totalRentabilidadePercentual = possuiFiltros ? list.Sum(r => r.RentabilidadePercentual) : 1;
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", totalRentabilidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor)
            {
                // Average price is total value over total quantity, e.g. 1500 / 60 = 25. A
                // quantity of zero gives 0 instead of dividing by zero.
                var valorMedioPorProduto = totalQuantidade == 0 ? 0 : totalValor / (decimal)totalQuantidade;
                PrecoMedioProdutoHeader = new ColunaTotal("Preço médio por produto", valorMedioPorProduto.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }
            if (_virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade)
            {
                // Margin is profit over value as a fraction, e.g. 300 / 1500 = 0.2, formatted as a
                // percentage. A value of zero gives 0.
                var margem = totalValor == 0 ? 0 : totalRentabilidade / totalValor;
                MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            // Quantity headers are built regardless of flags, matching the always-visible quantity
            // column.
            QuantidadeHeader = new ColunaTotal("Quantidade", totalQuantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            var totalQuantidadePercentual = possuiFiltros ? list.Sum(r => r.QuantidadePercentual) : 1;
            QuantidadePercentualHeader = new ColunaTotal("% Quantidade", totalQuantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            if (_virtualDatabase.PossuiQuilos)
            {
                // Quilos, Litros and Metros use the Database's plural label for the column, prefix
                // it with "% " for the percentage column, and show two decimal places.
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                var totalQuilos = list.Sum(r => r.Quilos);
                QuilosHeader = new ColunaTotal(descricao, totalQuilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var totalQuilosPercentual = possuiFiltros ? list.Sum(r => r.QuilosPercentual) : 1;
                QuilosPercentualHeader = new ColunaTotal($"% {descricao}", totalQuilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiLitros)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                var totalLitros = list.Sum(r => r.Litros);
                LitrosHeader = new ColunaTotal(descricao, totalLitros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var totalLitrosPercentual = possuiFiltros ? list.Sum(r => r.LitrosPercentual) : 1;
                LitrosPercentualHeader = new ColunaTotal($"% {descricao}", totalLitrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiMetros)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                var totalMetros = list.Sum(r => r.Metros);
                MetrosHeader = new ColunaTotal(descricao, totalMetros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                var totalMetrosPercentual = possuiFiltros ? list.Sum(r => r.MetrosPercentual) : 1;
                MetrosPercentualHeader = new ColunaTotal($"% {descricao}", totalMetrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Valor1 to Valor5 reuse the totals computed at the top of the method and format them
            // as money.
            if (_virtualDatabase.PossuiValor1)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                Valor1Header = new ColunaTotal(descricao, totalValor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var totalValor1Percentual = possuiFiltros ? list.Sum(x => x.Valor1Percentual) : 1;
                Valor1PercentualHeader = new ColunaTotal($"% {descricao}", totalValor1Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor2)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                Valor2Header = new ColunaTotal(descricao, totalValor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var totalValor2Percentual = possuiFiltros ? list.Sum(x => x.Valor2Percentual) : 1;
                Valor2PercentualHeader = new ColunaTotal($"% {descricao}", totalValor2Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor3)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                Valor3Header = new ColunaTotal(descricao, totalValor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var totalValor3Percentual = possuiFiltros ? list.Sum(x => x.Valor3Percentual) : 1;
                Valor3PercentualHeader = new ColunaTotal($"% {descricao}", totalValor3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor4)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                Valor4Header = new ColunaTotal(descricao, totalValor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var totalValor4Percentual = possuiFiltros ? list.Sum(x => x.Valor4Percentual) : 1;
                Valor4PercentualHeader = new ColunaTotal($"% {descricao}", totalValor4Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor5)
            {
                var descricao = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                Valor5Header = new ColunaTotal(descricao, totalValor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                var totalValor5Percentual = possuiFiltros ? list.Sum(x => x.Valor5Percentual) : 1;
                Valor5PercentualHeader = new ColunaTotal($"% {descricao}", totalValor5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Dimension counts are built even when the type is inactive; VisibilidadeColunas hides
            // those columns instead.
            var totalFiliais = list.Select(r => r.Filial).Distinct().Count();
            FilialHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Filial),
                                           $"{totalFiliais.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(eTipo.Filial, totalFiliais > 1).ToLower()}",
                                            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            var totalRegioes = list.Select(r => r.Regiao).Distinct().Count();
            RegiaoHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Regiao),
                                           $"{totalRegioes.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(eTipo.Regiao, totalRegioes > 1).ToLower()}",
                                            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            var totalCanais = list.Select(r => r.Canal).Distinct().Count();
            CanalHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Canal),
                                          $"{totalCanais.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(eTipo.Canal, totalCanais > 1).ToLower()}",
                                            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            var totalSegmentos = list.Select(r => r.Segmento).Distinct().Count();
            SegmentoHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Segmento),
                                             $"{totalSegmentos.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(eTipo.Segmento, totalSegmentos > 1).ToLower()}",
                                             eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            var totalCoringas = list.Select(r => r.Coringa).Distinct().Count();
            CoringaHeader = new ColunaTotal(_virtualDatabase.DescricaoTipoSingular(eTipo.Coringa),
                                            $"{totalCoringas.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(eTipo.Coringa, totalCoringas > 1).ToLower()}",
                                            eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        }

        /// <summary>
        /// As an async void event handler, it returns exceptions from loading to no caller. Columns
        /// are adjusted after the data arrives, and the grid is shown last. WPF may raise Loaded
        /// more than once, and the data is reloaded each time.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            await AtualizaAsync();
            VisibilidadeColunas();

            DataGridVisivel = true;

            Log.Information(Nome);
        }

        /// <summary>
        /// Filters from the full list, so a new term never narrows a previous result, then rebuilds
        /// totals for the new visible rows. A non-blank term selects every row in the grid, and a
        /// blank one clears the selection.
        /// </summary>
        public void Busca(string termo)
        {
            RepositorioVisivel = _repositorio.Busca(termo).ToList();

            CarregaTotais();

            if (!String.IsNullOrWhiteSpace(termo)) dataGrid.SelectAll();
            else dataGrid.UnselectAll();
        }

        /// <summary>
        /// Sets only the base flags from the Database; the percentage, average-price and margin
        /// flags follow through their derived getters.
        /// </summary>
        private void VisibilidadeColunas()
        {
            ValorVisivel = _virtualDatabase.PossuiValor;
            RentabilidadeVisivel = _virtualDatabase.PossuiRentabilidade;
            QuilosVisivel = _virtualDatabase.PossuiQuilos;
            LitrosVisivel = _virtualDatabase.PossuiLitros;
            MetrosVisivel = _virtualDatabase.PossuiMetros;
            Valor1Visivel = _virtualDatabase.PossuiValor1;
            Valor2Visivel = _virtualDatabase.PossuiValor2;
            Valor3Visivel = _virtualDatabase.PossuiValor3;
            Valor4Visivel = _virtualDatabase.PossuiValor4;
            Valor5Visivel = _virtualDatabase.PossuiValor5;
            FilialVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Filial);
            RegiaoVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Regiao);
            CanalVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Canal);
            SegmentoVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Segmento);
            CoringaVisivel = _virtualDatabase.TipoEstaAtivo(eTipo.Coringa);
        }

        /// <summary>
        /// Builds the CSV text from the grid itself, so it follows the grid's current rows and
        /// columns.
        /// </summary>
        public String GetCSVContent()
        {
            return dataGrid.GetCSVFromObject();
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGrid.Copiar();
        }

        /// <summary>
        /// Export follows the current search, because the table is built from RepositorioVisivel.
        /// The using declaration disposes the DataTable once the awaited save has finished.
        /// </summary>
        public async Task SaveExcelFile(String caminho)
        {
            if (dataGrid == null)
            {
                throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));
            }

            // Converter o DataGrid para DataTable
            using var dataTable = dataGrid.ToDataTable(RepositorioVisivel);

            // Salvar o DataTable em um arquivo Excel, passando o caminho do arquivo
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }

        #endregion
    }
}
