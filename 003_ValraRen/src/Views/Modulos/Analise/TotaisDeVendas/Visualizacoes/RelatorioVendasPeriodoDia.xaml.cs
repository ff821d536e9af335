/*
 * Shows sales totalled per day in a WPF grid and exposes the rows, a totals header per column and
 * visibility flags for data binding, with property notification written by hand. When the control
 * loads, AtualizaAsync builds the day rows from the virtual database on a background task,
 * reporting progress through _progresso into Progresso. It then copies the rows into
 * RepositorioVisivel and lets CarregaTotais fill every header from that list and from the
 * database. After the load, VisibilidadeColunas hides the columns the database lacks and the grid
 * is shown. Each percentage column is visible only when its base column and ExibeColunasPercentual
 * are both true. Selecting rows raises DataSelecionada with the covered period, and the grid
 * content can be copied, read as CSV or saved as an Excel file.
 */
using LiveChartsCore.SkiaSharpView.Painting;
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using Serilog;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using static ValraRen.Helpers.ExcelHelpers;
using File = System.IO.File;
using UserControl = System.Windows.Controls.UserControl;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    /// <summary>
    /// Interaction logic for RelatorioVendasPeriodoDia.xaml
    /// </summary>
    public partial class RelatorioVendasPeriodoDia : UserControl, IRelatorioVendas, INotifyPropertyChanged
    {
        /// <summary>
        /// The source of the day rows, of the Possui* flags that decide which totals and columns
        /// exist, of the KPI inputs and of the product and client counts. It is set once in the
        /// constructor, and DoNotNotify keeps the PropertyChanged weaver from treating it as a
        /// bindable property.
        /// </summary>
        [DoNotNotify]
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
        /// <summary>
        /// Created on the UI thread in the constructor, so the Progress&lt;double&gt; captures that
        /// thread's synchronization context. Reports made from the Task.Run worker are therefore
        /// delivered to _progresso_ProgressChanged on the UI thread, where setting the bound
        /// Progresso is allowed.
        /// </summary>
        [DoNotNotify]
        private readonly Progress<double> _progresso;
        /// <summary>
        /// Holds the full result of the last load. It stays null until AtualizaAsync finishes once,
        /// which PossuiResultado treats as "has results". Assigning it raises no change
        /// notification.
        /// </summary>
        public List<RelatorioVendasPeriodoDiaListItem> _repositorio;

        private double _progresso_visivel;
        /// <summary>
        /// Bound progress value fed only by _progresso reports. AtualizaAsync resets it to 0 before
        /// each load, and its upper range comes from whatever
        /// RelatorioVendasPeriodoDiaListItem.Lista reports.
        /// </summary>
        public double Progresso
        {
            get => _progresso_visivel;
            set
            {
                // Exact double comparison. Repeated reports of the same value raise no
                // notification, so the bound progress display is not refreshed for nothing.
                if (_progresso_visivel == value)
                    return;
                _progresso_visivel = value;
                OnPropertyChanged();
            }
        }
        private bool _carregando;
        /// <summary>
        /// True only between the start and end of AtualizaAsync. If Lista throws, it stays true,
        /// because the reset comes after the await.
        /// </summary>
        public bool Carregando
        {
            get => _carregando;
            private set
            {
                if (_carregando == value)
                    return;
                _carregando = value;
                OnPropertyChanged();
            }
        }
        private List<RelatorioVendasPeriodoDiaListItem> _repositorio_visivel;
        /// <summary>
        /// The list the grid and the totals read. AtualizaAsync assigns a new List each time, and
        /// List does not override Equals, so object.Equals compares references and every reload
        /// notifies.
        /// </summary>
        public List<RelatorioVendasPeriodoDiaListItem> RepositorioVisivel
        {
            get=> _repositorio_visivel;
            private set
            {
                if (object.Equals(_repositorio_visivel, value))
                    return;
                _repositorio_visivel = value;
                OnPropertyChanged();
            }
        }
        private bool _data_grid_visivel;
        /// <summary>
        /// Stays false until UserControl_Loaded has finished the first load and applied the column
        /// visibility, so the grid appears with its columns already settled.
        /// </summary>
        public bool DataGridVisivel
        {
            get => _data_grid_visivel;
            set
            {
                if (_data_grid_visivel == value)
                    return;
                _data_grid_visivel = value;
                OnPropertyChanged();
            }
        }
        private DataGridClipboardCopyMode _tipo_copia_datagrid;
        /// <summary>
        /// Chosen once in the constructor from permiteExportar. None turns off the grid's own
        /// clipboard copy, and IncludeHeader copies column titles along with the cells.
        /// </summary>
        public DataGridClipboardCopyMode TipoCopiaDatagrid
        {
            get => _tipo_copia_datagrid;
            set
            {
                if (_tipo_copia_datagrid == value)
                    return;
                _tipo_copia_datagrid = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Every ColunaTotal property here uses the same setter pattern: it notifies only when
        /// object.Equals says the new instance differs. CarregaTotais builds a fresh ColunaTotal on
        /// each call, so whether a reload raises a notification depends on how ColunaTotal
        /// compares.
        /// </summary>
        private ColunaTotal _data_header;
        public ColunaTotal DataHeader
        {
            get => _data_header;
            set
            {
                if (object.Equals(_data_header, value))
                    return;
                _data_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _dia_semana_header;
        public ColunaTotal DiaSemanaHeader
        {
            get => _dia_semana_header;
            set
            {
                if (object.Equals(_dia_semana_header, value))
                    return;
                _dia_semana_header = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Assigned only inside the PossuiValor branch of CarregaTotais. When the database has no
        /// value data it keeps its previous value, which is null before any load.
        /// </summary>
        private ColunaTotal _valor_header;
        public ColunaTotal ValorHeader
        {
            get => _valor_header;
            private set
            {
                if (object.Equals(_valor_header, value))
                    return;
                _valor_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_percentual_header;
        public ColunaTotal ValorPercentualHeader
        {
            get => _valor_percentual_header;
            private set
            {
                if (object.Equals(_valor_percentual_header, value))
                    return;
                _valor_percentual_header = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Also set only under PossuiValor. Its column is shown only when ValorVisivel and
        /// RentabilidadeVisivel are both true.
        /// </summary>
        private ColunaTotal _margem_header;
        public ColunaTotal MargemHeader
        {
            get => _margem_header;
            private set
            {
                if (object.Equals(_margem_header, value))
                    return;
                _margem_header = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Computed by CalculadoraKPI from the whole database, not from the rows in
        /// RepositorioVisivel.
        /// </summary>
        private ColunaTotal _ticket_medio_header;
        public ColunaTotal TicketMedioHeader
        {
            get => _ticket_medio_header;
            private set
            {
                if (object.Equals(_ticket_medio_header, value))
                    return;
                _ticket_medio_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _preco_medio_header;
        public ColunaTotal PrecoMedioHeader
        {
            get => _preco_medio_header;
            private set
            {
                if (object.Equals(_preco_medio_header, value))
                    return;
                _preco_medio_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _rentabilidade_header;
        public ColunaTotal RentabilidadeHeader
        {
            get => _rentabilidade_header;
            private set
            {
                if (object.Equals(_rentabilidade_header, value))
                    return;
                _rentabilidade_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _rentabilidade_percentual_header;
        public ColunaTotal RentabilidadePercentualHeader
        {
            get => _rentabilidade_percentual_header;
            private set
            {
                if (object.Equals(_rentabilidade_percentual_header, value))
                    return;
                _rentabilidade_percentual_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _quantidade_header;
        public ColunaTotal QuantidadeHeader
        {
            get => _quantidade_header;
            private set
            {
                if (object.Equals(_quantidade_header, value))
                    return;
                _quantidade_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _quantidade_percentual_header;
        public ColunaTotal QuantidadePercentualHeader
        {
            get => _quantidade_percentual_header;
            private set
            {
                if (object.Equals(_quantidade_percentual_header, value))
                    return;
                _quantidade_percentual_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _litros_header;
        public ColunaTotal LitrosHeader
        {
            get => _litros_header;
            private set
            {
                if (object.Equals(_litros_header, value))
                    return;
                _litros_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _litros_percentual_header;
        public ColunaTotal LitrosPercentualHeader
        {
            get => _litros_percentual_header;
            private set
            {
                if (object.Equals(_litros_percentual_header, value))
                    return;
                _litros_percentual_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _quilos_header;
        public ColunaTotal QuilosHeader
        {
            get => _quilos_header;
            private set
            {
                if (object.Equals(_quilos_header, value))
                    return;
                _quilos_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _quilos_percentual_header;
        public ColunaTotal QuilosPercentualHeader
        {
            get => _quilos_percentual_header;
            private set
            {
                if (object.Equals(_quilos_percentual_header, value))
                    return;
                _quilos_percentual_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _metros_header;
        public ColunaTotal MetrosHeader
        {
            get => _metros_header;
            private set
            {
                if (object.Equals(_metros_header, value))
                    return;
                _metros_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _metros_percentual_header;
        public ColunaTotal MetrosPercentualHeader
        {
            get => _metros_percentual_header;
            private set
            {
                if (object.Equals(_metros_percentual_header, value))
                    return;
                _metros_percentual_header = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Valor1 to Valor5 are generic money columns. CarregaTotais titles them with
        /// DescricaoTipoPlural from the database and sets them only when the matching PossuiValorN
        /// flag is true.
        /// </summary>
        private ColunaTotal _valor_1_header;
        public ColunaTotal Valor1Header
        {
            get => _valor_1_header;
            private set
            {
                if (object.Equals(_valor_1_header, value))
                    return;
                _valor_1_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_1_percentual_header;
        public ColunaTotal Valor1PercentualHeader
        {
            get => _valor_1_percentual_header;
            private set
            {
                if (object.Equals(_valor_1_percentual_header, value))
                    return;
                _valor_1_percentual_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_2_header;
        public ColunaTotal Valor2Header
        {
            get => _valor_2_header;
            private set
            {
                if (object.Equals(_valor_2_header, value))
                    return;
                _valor_2_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_2_percentual_header;
        public ColunaTotal Valor2PercentualHeader
        {
            get => _valor_2_percentual_header;
            private set
            {
                if (object.Equals(_valor_2_percentual_header, value))
                    return;
                _valor_2_percentual_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_3_header;
        public ColunaTotal Valor3Header
        {
            get => _valor_3_header;
            private set
            {
                if (object.Equals(_valor_3_header, value))
                    return;
                _valor_3_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_3_percentual_header;
        public ColunaTotal Valor3PercentualHeader
        {
            get => _valor_3_percentual_header;
            private set
            {
                if (object.Equals(_valor_3_percentual_header, value))
                    return;
                _valor_3_percentual_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_4_header;
        public ColunaTotal Valor4Header
        {
            get => _valor_4_header;
            private set
            {
                if (object.Equals(_valor_4_header, value))
                    return;
                _valor_4_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_4_percentual_header;
        public ColunaTotal Valor4PercentualHeader
        {
            get => _valor_4_percentual_header;
            private set
            {
                if (object.Equals(_valor_4_percentual_header, value))
                    return;
                _valor_4_percentual_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_5_header;
        public ColunaTotal Valor5Header
        {
            get => _valor_5_header;
            private set
            {
                if (object.Equals(_valor_5_header, value))
                    return;
                _valor_5_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _valor_5_percentual_header;
        public ColunaTotal Valor5PercentualHeader
        {
            get => _valor_5_percentual_header;
            private set
            {
                if (object.Equals(_valor_5_percentual_header, value))
                    return;
                _valor_5_percentual_header = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Filled from the sum over _repositorio, not RepositorioVisivel. The two lists hold the
        /// same rows right after AtualizaAsync.
        /// </summary>
        private ColunaTotal _pedidos_header;
        public ColunaTotal PedidosHeader
        {
            get => _pedidos_header;
            private set
            {
                if (object.Equals(_pedidos_header, value))
                    return;
                _pedidos_header = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Product and client totals are plain counts of the database collections and do not depend
        /// on the day rows.
        /// </summary>
        private ColunaTotal _produtos_header;
        public ColunaTotal ProdutosHeader
        {
            get => _produtos_header;
            private set
            {
                if (object.Equals(_produtos_header, value))
                    return;
                _produtos_header = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _clientes_header;
        public ColunaTotal ClientesHeader
        {
            get => _clientes_header;
            private set
            {
                if (object.Equals(_clientes_header, value))
                    return;
                _clientes_header = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// All visibility flags start true, so every column is shown until VisibilidadeColunas runs
        /// after the first load. Data, DiaSemana, Quantidade, Pedidos, Produtos and Clientes are
        /// never changed by this control.
        /// </summary>
        private bool _data_visivel = true;
        public bool DataVisivel
        {
            get => _data_visivel;
            set
            {
                if (_data_visivel == value)
                    return;
                _data_visivel = value;
                OnPropertyChanged();
            }
        }
        private bool _dia_semana_visivel = true;
        public bool DiaSemanaVisivel
        {
            get => _dia_semana_visivel;
            set
            {
                if (_dia_semana_visivel == value)
                    return;
                _dia_semana_visivel = value;
                OnPropertyChanged();
            }
        }
        private bool _valor_visivel = true;
        public bool ValorVisivel
        {
            get => _valor_visivel;
            set
            {
                if (_valor_visivel == value)
                    return;
                _valor_visivel = value;
                // The derived flags below read ValorVisivel, so they are re-notified whenever it
                // changes. A binding re-reads those getters, which already see the new backing
                // field.
                OnPropertyChanged(nameof(ValorPercentualVisivel));
                OnPropertyChanged(nameof(MargemVisivel));
                OnPropertyChanged(nameof(TicketMedioVisivel));
                OnPropertyChanged(nameof(PrecoMedioVisivel));
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Each *PercentualVisivel flag is its base flag AND ExibeColunasPercentual. For example,
        /// ValorVisivel true with ExibeColunasPercentual false hides "% Valor". Turning the switch
        /// on shows it, and setting ValorVisivel to false hides it again.
        /// </summary>
        public bool ValorPercentualVisivel => ValorVisivel && ExibeColunasPercentual;
        /// <summary>
        /// Depends on two flags, so both the ValorVisivel and RentabilidadeVisivel setters raise
        /// its notification.
        /// </summary>
        public bool MargemVisivel => ValorVisivel && RentabilidadeVisivel;
        public bool TicketMedioVisivel => ValorVisivel;
        public bool PrecoMedioVisivel => ValorVisivel;

        private bool _rentabilidade_visivel = true;
        public bool RentabilidadeVisivel
        {
            get => _rentabilidade_visivel;
            set
            {
                if (_rentabilidade_visivel == value)
                    return;
                _rentabilidade_visivel = value;
                // MargemVisivel and RentabilidadePercentualVisivel both read this flag, so both
                // are re-notified here.
                OnPropertyChanged(nameof(MargemVisivel));
                OnPropertyChanged(nameof(RentabilidadePercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool RentabilidadePercentualVisivel => RentabilidadeVisivel && ExibeColunasPercentual;

        private bool _quantidade_visivel = true;
        public bool QuantidadeVisivel
        {
            get => _quantidade_visivel;
            set
            {
                if (_quantidade_visivel == value)
                    return;
                _quantidade_visivel = value;
                // The Litros, Quilos, Metros and ValorN setters below follow the same rule: notify
                // the one percentage flag that reads them, then the flag itself.
                OnPropertyChanged(nameof(QuantidadePercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool QuantidadePercentualVisivel => QuantidadeVisivel && ExibeColunasPercentual;

        private bool _litros_visivel = true;
        public bool LitrosVisivel
        {
            get => _litros_visivel;
            set
            {
                if (_litros_visivel == value)
                    return;
                _litros_visivel = value;
                OnPropertyChanged(nameof(LitrosPercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool LitrosPercentualVisivel => LitrosVisivel && ExibeColunasPercentual;

        private bool _quilos_visivel = true;
        public bool QuilosVisivel
        {
            get => _quilos_visivel;
            set
            {
                if (_quilos_visivel == value)
                    return;
                _quilos_visivel = value;
                OnPropertyChanged(nameof(QuilosPercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool QuilosPercentualVisivel => QuilosVisivel && ExibeColunasPercentual;

        private bool _metros_visivel = true;
        public bool MetrosVisivel
        {
            get => _metros_visivel;
            set
            {
                if (_metros_visivel == value)
                    return;
                _metros_visivel = value;
                OnPropertyChanged(nameof(MetrosPercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool MetrosPercentualVisivel => MetrosVisivel && ExibeColunasPercentual;

        private bool _valor_1_visivel = true;
        public bool Valor1Visivel
        {
            get => _valor_1_visivel;
            set
            {
                if (_valor_1_visivel == value)
                    return;
                _valor_1_visivel = value;
                OnPropertyChanged(nameof(Valor1PercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool Valor1PercentualVisivel => Valor1Visivel && ExibeColunasPercentual;

        private bool _valor_2_visivel = true;
        public bool Valor2Visivel
        {
            get => _valor_2_visivel;
            set
            {
                if (_valor_2_visivel == value)
                    return;
                _valor_2_visivel = value;
                OnPropertyChanged(nameof(Valor2PercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool Valor2PercentualVisivel => Valor2Visivel && ExibeColunasPercentual;

        private bool _valor_3_visivel = true;
        public bool Valor3Visivel
        {
            get => _valor_3_visivel;
            set
            {
                if (_valor_3_visivel == value)
                    return;
                _valor_3_visivel = value;
                OnPropertyChanged(nameof(Valor3PercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool Valor3PercentualVisivel => Valor3Visivel && ExibeColunasPercentual;

        private bool _valor_4_visivel = true;
        public bool Valor4Visivel
        {
            get => _valor_4_visivel;
            set
            {
                if (_valor_4_visivel == value)
                    return;
                _valor_4_visivel = value;
                OnPropertyChanged(nameof(Valor4PercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool Valor4PercentualVisivel => Valor4Visivel && ExibeColunasPercentual;

        private bool _valor_5_visivel = true;
        public bool Valor5Visivel
        {
            get => _valor_5_visivel;
            set
            {
                if (_valor_5_visivel == value)
                    return;
                _valor_5_visivel = value;
                OnPropertyChanged(nameof(Valor5PercentualVisivel));
                OnPropertyChanged();
            }
        }
        public bool Valor5PercentualVisivel => Valor5Visivel && ExibeColunasPercentual;

        private bool _pedidos_visivel = true;
        public bool PedidosVisivel
        {
            get => _pedidos_visivel;
            set
            {
                if (_pedidos_visivel == value)
                    return;
                _pedidos_visivel = value;
                OnPropertyChanged();
            }
        }
        private bool _produtos_visivel = true;
        public bool ProdutosVisivel
        {
            get => _produtos_visivel;
            set
            {
                if (_produtos_visivel == value)
                    return;
                _produtos_visivel = value;
                OnPropertyChanged();
            }
        }
        private bool _clientes_visivel = true;
        public bool ClientesVisivel
        {
            get => _clientes_visivel;
            set
            {
                if (_clientes_visivel == value)
                    return;
                _clientes_visivel = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Defaults to false, so every percentage column starts hidden regardless of the base
        /// flags.
        /// </summary>
        private bool _exibe_colunas_percentual;
        public bool ExibeColunasPercentual
        {
            get => _exibe_colunas_percentual;
            set
            {
                if (_exibe_colunas_percentual == value)
                    return;
                _exibe_colunas_percentual = value;
                // The eleven derived *PercentualVisivel flags all read this switch, so each must
                // be re-notified here. Any new percentage flag must be added to this list or its
                // column will not react to the switch.
                OnPropertyChanged(nameof(ValorPercentualVisivel));
                OnPropertyChanged(nameof(RentabilidadePercentualVisivel));
                OnPropertyChanged(nameof(QuantidadePercentualVisivel));
                OnPropertyChanged(nameof(LitrosPercentualVisivel));
                OnPropertyChanged(nameof(QuilosPercentualVisivel));
                OnPropertyChanged(nameof(MetrosPercentualVisivel));
                OnPropertyChanged(nameof(Valor1PercentualVisivel));
                OnPropertyChanged(nameof(Valor2PercentualVisivel));
                OnPropertyChanged(nameof(Valor3PercentualVisivel));
                OnPropertyChanged(nameof(Valor4PercentualVisivel));
                OnPropertyChanged(nameof(Valor5PercentualVisivel));
                OnPropertyChanged(nameof(ExibeColunasPercentual));
            }
        }

        #region IRelatorio
        /// <summary>
        /// Events the host of the IRelatorioVendas view can subscribe to. This control raises
        /// DadosAtualizados after each load and DataSelecionada on grid selection.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;
        public event EventHandler? DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
        public event PropertyChangedEventHandler? PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        public eModulo TipoModulo => eModulo.DashboardVendas;

        private eTipo _tipo_filtro;
        public eTipo TipoFiltro
        {
            get => _tipo_filtro;
            private set
            {
                if (_tipo_filtro == value)
                    return;
                _tipo_filtro = value;
                OnPropertyChanged();
            }
        }

        public bool PermiteBusca => false;

        public string Nome => "Relatório de vendas por dia";
        /// <summary>
        /// True when no load has happened yet (null) or when the last load returned at least one
        /// row. It is false only after a load that produced zero days.
        /// </summary>
        public bool PossuiResultado => _repositorio == null || _repositorio.Any();
        private bool _painel_visivel;
        public bool PainelVisivel
        {
            get => _painel_visivel;
            set
            {
                if (_painel_visivel == value)
                    return;
                _painel_visivel = value;
                OnPropertyChanged();
            }
        }
        public bool PossuiPainel => false;
        #endregion

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so setters call it with no
        /// argument. Setters that notify a different property pass nameof explicitly.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// InitializeComponent must run first so the named elements from the XAML, such as
        /// dataGrid, exist before anything touches them. The header and visibility properties are
        /// left for the load to fill.
        /// </summary>
        public RelatorioVendasPeriodoDia(VirtualDatabase.DataModel.Database database, bool permiteExportar)
        {
            InitializeComponent();

            _virtualDatabase = database;

            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
        }

        private void _progresso_ProgressChanged(object? sender, double e)
        {
            Progresso = e;
        }

        /// <summary>
        /// Loads the day rows, publishes them and refreshes the totals. The order matters:
        /// RepositorioVisivel must be assigned before CarregaTotais, which reads it, and
        /// DadosAtualizados fires only after Carregando is cleared.
        /// </summary>
        public async Task AtualizaAsync()
        {
            Progresso = 0;
            Carregando = true;

            // Both Lista and ToList run inside Task.Run, so the enumeration runs on a worker
            // thread and not on the UI thread. The await returns to the UI thread before the bound
            // properties are set.
            _repositorio = await Task.Run(() => RelatorioVendasPeriodoDiaListItem.Lista(_virtualDatabase, _progresso).ToList());

            // The grid gets its own copy, so code that changes the visible list does not alter
            // _repositorio, which keeps the full result.
            RepositorioVisivel = _repositorio.ToList();

            CarregaTotais();

            Carregando = false;
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Rebuilds every totals header from the current RepositorioVisivel and the database. Each
        /// optional column is filled only when the database reports having that kind of data, while
        /// Data, Dia da semana, Quantidade, Pedidos, Produtos and Clientes are always filled.
        /// </summary>
        void CarregaTotais()
        {
            var lista = RepositorioVisivel;
            var diasComVendas = CalculaDiasComVendas();
            // One row per day, so the row count is the number of days listed in the Data header.
            var quantidade = lista.Count;

            var valor = lista.Sum(v => v.ValorTotal);
            var rentabilidade = lista.Sum(v => v.RentabilidadeTotal);
            var qtd = lista.Sum(v => v.Quantidade);
            var litros = lista.Sum(v => v.Litros);
            var quilos = lista.Sum(v => v.Quilos);
            var metros = lista.Sum(v => v.Metros);
            var valor1 = lista.Sum(v => v.Valor1);
            var valor2 = lista.Sum(v => v.Valor2);
            var valor3 = lista.Sum(v => v.Valor3);
            var valor4 = lista.Sum(v => v.Valor4);
            var valor5 = lista.Sum(v => v.Valor5);

            // Plural only above one. For example, 5 rows give "5 dias", while 1 or 0 rows give "1
            // dia" and "0 dia".
            var diasLabel = quantidade > 1 ? "dias" : "dia";
            DataHeader = new ColunaTotal("Data", $"{quantidade} {diasLabel}");
            DiaSemanaHeader = new ColunaTotal("Dia da semana", "-", eEstiloTotalColuna.Texto);

            if (_virtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor", valor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                // Every percentage header shows a fixed "100%", since the totals row stands for
                // the whole period. Only the rows carry their own shares.
                ValorPercentualHeader = new ColunaTotal("% Valor", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                
                // Uses the summed value and profitability of the visible rows. The rentabilidade
                // sum is computed even when PossuiRentabilidade is false.
                var margem = CalculadoraKPI.Margem(valor, rentabilidade);
                MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
                
                var ticketMedio = CalculadoraKPI.TicketMedio(_virtualDatabase);
                TicketMedioHeader = new ColunaTotal("Ticket médio", ticketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
                
                var precoMedio = CalculadoraKPI.PrecoMedio(_virtualDatabase);
                PrecoMedioHeader = new ColunaTotal("Preço médio de produto", precoMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            if (_virtualDatabase.PossuiRentabilidade)
            {
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", rentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Quantity has no Possui* guard, matching QuantidadeVisivel, which VisibilidadeColunas
            // never turns off.
            QuantidadeHeader = new ColunaTotal("Quantidade", qtd.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            QuantidadePercentualHeader = new ColunaTotal("% Quantidade", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            if (_virtualDatabase.PossuiLitros)
            {
                // The column title comes from the database's plural description for this measure
                // type, and the percentage title is that same text with "% " in front.
                var litrosLabel = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                // Physical measures are formatted with two decimals, while the ValorN columns
                // below use money formatting.
                LitrosHeader = new ColunaTotal(litrosLabel, litros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                LitrosPercentualHeader = new ColunaTotal($"% {litrosLabel}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }
            if (_virtualDatabase.PossuiQuilos)
            {
                var quilosLabel = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                QuilosHeader = new ColunaTotal(quilosLabel, quilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                QuilosPercentualHeader = new ColunaTotal($"% {quilosLabel}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }
            if (_virtualDatabase.PossuiMetros)
            {
                var metrosLabel = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                MetrosHeader = new ColunaTotal(metrosLabel, metros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                MetrosPercentualHeader = new ColunaTotal($"% {metrosLabel}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }
            if (_virtualDatabase.PossuiValor1)
            {
                var valor1Label = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                Valor1Header = new ColunaTotal(valor1Label, valor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor1PercentualHeader = new ColunaTotal($"% {valor1Label}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }
            if (_virtualDatabase.PossuiValor2)
            {
                var valor2Label = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                Valor2Header = new ColunaTotal(valor2Label, valor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor2PercentualHeader = new ColunaTotal($"% {valor2Label}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }
            if (_virtualDatabase.PossuiValor3)
            {
                var valor3Label = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                Valor3Header = new ColunaTotal(valor3Label, valor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor3PercentualHeader = new ColunaTotal($"% {valor3Label}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }
            if (_virtualDatabase.PossuiValor4)
            {
                var valor4Label = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                Valor4Header = new ColunaTotal(valor4Label, valor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor4PercentualHeader = new ColunaTotal($"% {valor4Label}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }
            if (_virtualDatabase.PossuiValor5)
            {
                var valor5Label = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                Valor5Header = new ColunaTotal(valor5Label, valor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor5PercentualHeader = new ColunaTotal($"% {valor5Label}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Summed from _repositorio, the full last load, and not from the visible list.
            var pedidos = _repositorio.Sum(r => r.Pedidos);
            PedidosHeader = new ColunaTotal("Pedidos", pedidos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            
            // Counts every product and client in the database, whichever days are shown.
            var produtos = _virtualDatabase.Produtos.Count();
            ProdutosHeader = new ColunaTotal("Produtos", produtos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            
            var clientes = _virtualDatabase.Clientes.Count();
            ClientesHeader = new ColunaTotal("Clientes", clientes.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
        }

        /// <summary>
        /// Copies the database's Possui* flags into the column visibility flags. Each setter
        /// re-notifies its dependent percentage or margin flags. Quantidade and the count columns
        /// are not touched and stay visible.
        /// </summary>
        void VisibilidadeColunas()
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
        }

        /// <summary>
        /// Returns the whole-day span between the earliest and latest sale Emission. For example, a
        /// first sale on day 1 at 10:00 and a last sale on day 5 at 09:00 give 3 days 23 hours, and
        /// Days truncates that to 3. Sales on a single day give 0, and an empty Vendas gives 0
        /// without calling Min, which would throw on an empty sequence.
        /// </summary>
        int CalculaDiasComVendas()
        {
            if(!_virtualDatabase.Vendas.Any())
                return 0;

            var dataMinima = _virtualDatabase.Vendas.Min(v => v.Emissao);
            return _virtualDatabase.Vendas.Max(v => v.Emissao).Subtract(dataMinima).Days;
        }

        /// <summary>
        /// As an async void handler, any exception from AtualizaAsync is raised on the dispatcher
        /// instead of being returned. Visibility is applied only after the load, and the grid is
        /// shown last. The report name is written to the Serilog log once loading ends.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            await AtualizaAsync();
            VisibilidadeColunas();
            DataGridVisivel = true;
            Log.Information(Nome);
        }

        public IEnumerable<Filtro> FiltrosSelecionados()
        {
            throw new Exception();
        }

        public void Busca(string termo)
        {

        }

        /// <summary>
        /// Reads the CSV from the grid itself through an extension method, so it reflects what the
        /// grid currently holds.
        /// </summary>
        public string GetCSVContent() => dataGrid.GetCSVFromObject();

        private void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (sender is not DataGrid dataGrid)
                return;

            // Grid rows are RelatorioVendasPeriodoDiaListItem, so the selection is cast to that
            // type to read each row's Data.
            var itens = dataGrid.SelectedItems.Cast<RelatorioVendasPeriodoDiaListItem>().ToList();


            // An empty selection is reported to subscribers with null event args, meaning no date
            // is selected.
            if (itens is null || itens.Count == 0)
            {
                DataSelecionada.Invoke(this, null);
                return;
            }


            // The period runs from the earliest to the latest selected date, whether or not the
            // selection is contiguous. For example, selecting days 3 and 7 gives the period 3 to
            // 7, which includes days 4 to 6.
            var dataInicial = itens.Min(x => x.Data);
            var dataFinal = itens.Max(x => x.Data);
            // A single row gives a label with just its short date. Two or more rows give "first à
            // last".
            var label = itens.Count == 1 ? dataInicial.ToShortDateString() : $"{dataInicial.ToShortDateString()} à {dataFinal.ToShortDateString()}";
            var periodo = new Periodo(dataInicial, dataFinal);
            DataSelecionada.Invoke(this, new DataSelecionadaRelatorioEventArgs(label, periodo));
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGrid.Copiar();
        }

        /// <summary>
        /// Builds a DataTable from the grid's columns and the RepositorioVisivel rows, then saves
        /// it as an Excel file at caminho. The using declaration disposes the table only after the
        /// awaited save has completed.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
        {
            if (dataGrid == null)
                throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));

            using var dataTable = dataGrid.ToDataTable(RepositorioVisivel);
            await dataTable.SaveExcelFileAsync(caminho);
        }
    }
}
