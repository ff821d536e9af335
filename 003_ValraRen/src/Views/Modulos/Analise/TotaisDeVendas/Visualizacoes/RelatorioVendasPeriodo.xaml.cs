/*
 * Shows sales grouped by a chosen period length (day, week, month, bimester, quarter, semester or
 * year) in a data grid, with a header row of totals for each measure. When the control loads,
 * AtualizaAsync builds the grouped rows on a worker thread, reporting progress through a
 * Progress<double> whose updates feed the bound Progresso property, then copies the rows into
 * RepositorioVisivel and has CarregaTotais fill every ColunaTotal header from that copy. Only
 * after the data and totals exist does the load handler switch column visibility to match what the
 * database holds and reveal the grid. Selecting rows raises DataSelecionada with the span from the
 * first to the last selected period, and copying, CSV and Excel export all read from the same grid
 * and visible list.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    public partial class RelatorioVendasPeriodo : UserControl, IRelatorioVendas, INotifyPropertyChanged
    {
        /// <summary>
        /// Data source for every row, total and KPI; set once in the constructor and read on both
        /// the UI thread and the worker thread started by AtualizaAsync.
        /// </summary>
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
        /// <summary>
        /// Full, period-sorted result of the last refresh; null until the first AtualizaAsync
        /// finishes, which PossuiResultado relies on.
        /// </summary>
        private List<RelatorioVendasPeriodoList> _repositorio;
        /// <summary>
        /// Created in the constructor, so its ProgressChanged handler runs on the thread that built
        /// the control and can set the bound Progresso property even when Report is called from the
        /// worker thread.
        /// </summary>
        private readonly Progress<double> _progresso;
        /// <summary>
        /// Fixed period length chosen at construction; it drives how dates are grouped in
        /// GetPeriodoFromData and the names used in Nome, NomeAba and the period header.
        /// </summary>
        private readonly eTipoSelecao _tipoPeriodo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler DadosAtualizados;
        /// <summary>
        /// Raised from DataGrid_SelectionChanged with a description and the combined period of the
        /// selected rows, or with null arguments when nothing is selected.
        /// </summary>
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        /// <summary>
        /// Every property setter below funnels its notifications through here so bindings refresh;
        /// handlers are optional, hence the null-conditional invoke.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
            => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        public eModulo TipoModulo => eModulo.RelatorioVendas;

        eTipo _TipoFiltro;

        /// <summary>
        /// Its setter is private, and nothing in this control changes it after construction.
        /// </summary>
        public eTipo TipoFiltro
        {
            get => _TipoFiltro;
            private set
            {
                if (_TipoFiltro == value)
                    return;

                _TipoFiltro = value;
                OnPropertyChanged(nameof(TipoFiltro));
            }
        }

        public bool PermiteBusca => false;

        /// <summary>
        /// Builds the title by appending the lowercased singular name of the period element to a
        /// fixed prefix, so a monthly report reads as the prefix followed by the month element's
        /// singular name in lower case.
        /// </summary>
        [DependsOn(nameof(_tipoPeriodo), nameof(_virtualDatabase))]
        public string Nome => @"Relatório de vendas por " + ElementoFactory.GetElementoFiltro(_tipoPeriodo, _virtualDatabase).NomeSingular.ToLower();

        /// <summary>
        /// True before the first refresh, while _repositorio is still null, so an empty-result
        /// state is not shown while loading; after a refresh it is true only if at least one period
        /// row exists.
        /// </summary>
        [DependsOn(nameof(_repositorio))]
        public bool PossuiResultado => _repositorio == null || _repositorio.Any();

        private double _Progresso;
        public double Progresso
        {
            get => _Progresso;
            set
            {
                if (_Progresso == value)
                    return;

                _Progresso = value;
                OnPropertyChanged(nameof(Progresso));
            }
        }

        private bool _Carregando;
        public bool Carregando
        {
            get => _Carregando;
            private set
            {
                if (_Carregando == value)
                    return;

                _Carregando = value;
                OnPropertyChanged(nameof(Carregando));
            }
        }

        /// <summary>
        /// Rows bound to the grid; a separate list from _repositorio so that assigning it after
        /// every refresh is a new reference and the setter's Equals check lets the change
        /// notification through.
        /// </summary>
        private List<RelatorioVendasPeriodoList> _RepositorioVisivel;
        public List<RelatorioVendasPeriodoList> RepositorioVisivel
        {
            get => _RepositorioVisivel;
            private set
            {
                if (Equals(_RepositorioVisivel, value))
                    return;

                _RepositorioVisivel = value;
                OnPropertyChanged(nameof(RepositorioVisivel));
            }
        }

        private bool _DataGridVisivel;
        public bool DataGridVisivel
        {
            get => _DataGridVisivel;
            set
            {
                if (_DataGridVisivel == value)
                    return;

                _DataGridVisivel = value;
                OnPropertyChanged(nameof(DataGridVisivel));
            }
        }

        /// <summary>
        /// Backs the grid's clipboard mode; the constructor picks IncludeHeader or None from the
        /// export permission.
        /// </summary>
        private DataGridClipboardCopyMode _TipoCopiaDatagrid;

        public DataGridClipboardCopyMode TipoCopiaDatagrid
        {
            get => _TipoCopiaDatagrid;
            set
            {
                if (_TipoCopiaDatagrid == value)
                    return;

                _TipoCopiaDatagrid = value;
                OnPropertyChanged(nameof(TipoCopiaDatagrid));
            }
        }

        /// <summary>
        /// Each ColunaTotal header below holds the caption and the formatted total shown above one
        /// grid column; all are filled by CarregaTotais, and those tied to optional measures stay
        /// null when the database lacks that measure.
        /// </summary>
        private ColunaTotal _PeriodoHeader;
        public ColunaTotal PeriodoHeader
        {
            get => _PeriodoHeader;
            set
            {
                if (Equals(_PeriodoHeader, value))
                    return;

                _PeriodoHeader = value;
                OnPropertyChanged(nameof(PeriodoHeader));
            }
        }

        private ColunaTotal _ValorHeader;
        public ColunaTotal ValorHeader
        {
            get => _ValorHeader;
            set
            {
                if (Equals(_ValorHeader, value))
                    return;

                _ValorHeader = value;
                OnPropertyChanged(nameof(ValorHeader));
            }
        }

        private ColunaTotal _ValorPercentualHeader;
        public ColunaTotal ValorPercentualHeader
        {
            get => _ValorPercentualHeader;
            set
            {
                if (Equals(_ValorPercentualHeader, value))
                    return;

                _ValorPercentualHeader = value;
                OnPropertyChanged(nameof(ValorPercentualHeader));
            }
        }

        private ColunaTotal _RentabilidadeHeader;
        public ColunaTotal RentabilidadeHeader
        {
            get => _RentabilidadeHeader;
            set
            {
                if (Equals(_RentabilidadeHeader, value))
                    return;

                _RentabilidadeHeader = value;
                OnPropertyChanged(nameof(RentabilidadeHeader));
            }
        }

        private ColunaTotal _RentabilidadePercentualHeader;
        public ColunaTotal RentabilidadePercentualHeader
        {
            get => _RentabilidadePercentualHeader;
            set
            {
                if (Equals(_RentabilidadePercentualHeader, value))
                    return;

                _RentabilidadePercentualHeader = value;
                OnPropertyChanged(nameof(RentabilidadePercentualHeader));
            }
        }

        private ColunaTotal _QuantidadeHeader;
        public ColunaTotal QuantidadeHeader
        {
            get => _QuantidadeHeader;
            set
            {
                if (Equals(_QuantidadeHeader, value))
                    return;

                _QuantidadeHeader = value;
                OnPropertyChanged(nameof(QuantidadeHeader));
            }
        }

        private ColunaTotal _QuantidadePercentualHeader;
        public ColunaTotal QuantidadePercentualHeader
        {
            get => _QuantidadePercentualHeader;
            set
            {
                if (Equals(_QuantidadePercentualHeader, value))
                    return;

                _QuantidadePercentualHeader = value;
                OnPropertyChanged(nameof(QuantidadePercentualHeader));
            }
        }

        private ColunaTotal _QuilosHeader;
        public ColunaTotal QuilosHeader
        {
            get => _QuilosHeader;
            set
            {
                if (Equals(_QuilosHeader, value))
                    return;

                _QuilosHeader = value;
                OnPropertyChanged(nameof(QuilosHeader));
            }
        }

        private ColunaTotal _QuilosPercentualHeader;
        public ColunaTotal QuilosPercentualHeader
        {
            get => _QuilosPercentualHeader;
            set
            {
                if (Equals(_QuilosPercentualHeader, value))
                    return;

                _QuilosPercentualHeader = value;
                OnPropertyChanged(nameof(QuilosPercentualHeader));
            }
        }

        private ColunaTotal _LitrosHeader;
        public ColunaTotal LitrosHeader
        {
            get => _LitrosHeader;
            set
            {
                if (Equals(_LitrosHeader, value))
                    return;

                _LitrosHeader = value;
                OnPropertyChanged(nameof(LitrosHeader));
            }
        }

        private ColunaTotal _LitrosPercentualHeader;
        public ColunaTotal LitrosPercentualHeader
        {
            get => _LitrosPercentualHeader;
            set
            {
                if (Equals(_LitrosPercentualHeader, value))
                    return;

                _LitrosPercentualHeader = value;
                OnPropertyChanged(nameof(LitrosPercentualHeader));
            }
        }

        private ColunaTotal _MetrosHeader;
        public ColunaTotal MetrosHeader
        {
            get => _MetrosHeader;
            set
            {
                if (Equals(_MetrosHeader, value))
                    return;

                _MetrosHeader = value;
                OnPropertyChanged(nameof(MetrosHeader));
            }
        }

        private ColunaTotal _MetrosPercentualHeader;
        public ColunaTotal MetrosPercentualHeader
        {
            get => _MetrosPercentualHeader;
            set
            {
                if (Equals(_MetrosPercentualHeader, value))
                    return;

                _MetrosPercentualHeader = value;
                OnPropertyChanged(nameof(MetrosPercentualHeader));
            }
        }

        private ColunaTotal _Valor1Header;
        public ColunaTotal Valor1Header
        {
            get => _Valor1Header;
            set
            {
                if (Equals(_Valor1Header, value))
                    return;

                _Valor1Header = value;
                OnPropertyChanged(nameof(Valor1Header));
            }
        }

        private ColunaTotal _Valor1PercentualHeader;
        public ColunaTotal Valor1PercentualHeader
        {
            get => _Valor1PercentualHeader;
            set
            {
                if (Equals(_Valor1PercentualHeader, value))
                    return;

                _Valor1PercentualHeader = value;
                OnPropertyChanged(nameof(Valor1PercentualHeader));
            }
        }

        private ColunaTotal _Valor2Header;
        public ColunaTotal Valor2Header
        {
            get => _Valor2Header;
            set
            {
                if (Equals(_Valor2Header, value))
                    return;

                _Valor2Header = value;
                OnPropertyChanged(nameof(Valor2Header));
            }
        }

        private ColunaTotal _Valor2PercentualHeader;
        public ColunaTotal Valor2PercentualHeader
        {
            get => _Valor2PercentualHeader;
            set
            {
                if (Equals(_Valor2PercentualHeader, value))
                    return;

                _Valor2PercentualHeader = value;
                OnPropertyChanged(nameof(Valor2PercentualHeader));
            }
        }

        private ColunaTotal _Valor3Header;
        public ColunaTotal Valor3Header
        {
            get => _Valor3Header;
            set
            {
                if (Equals(_Valor3Header, value))
                    return;

                _Valor3Header = value;
                OnPropertyChanged(nameof(Valor3Header));
            }
        }

        private ColunaTotal _Valor3PercentualHeader;
        public ColunaTotal Valor3PercentualHeader
        {
            get => _Valor3PercentualHeader;
            set
            {
                if (Equals(_Valor3PercentualHeader, value))
                    return;

                _Valor3PercentualHeader = value;
                OnPropertyChanged(nameof(Valor3PercentualHeader));
            }
        }

        private ColunaTotal _Valor4Header;
        public ColunaTotal Valor4Header
        {
            get => _Valor4Header;
            set
            {
                if (Equals(_Valor4Header, value))
                    return;

                _Valor4Header = value;
                OnPropertyChanged(nameof(Valor4Header));
            }
        }

        private ColunaTotal _Valor4PercentualHeader;
        public ColunaTotal Valor4PercentualHeader
        {
            get => _Valor4PercentualHeader;
            set
            {
                if (Equals(_Valor4PercentualHeader, value))
                    return;

                _Valor4PercentualHeader = value;
                OnPropertyChanged(nameof(Valor4PercentualHeader));
            }
        }

        private ColunaTotal _Valor5Header;
        public ColunaTotal Valor5Header
        {
            get => _Valor5Header;
            set
            {
                if (Equals(_Valor5Header, value))
                    return;

                _Valor5Header = value;
                OnPropertyChanged(nameof(Valor5Header));
            }
        }

        private ColunaTotal _Valor5PercentualHeader;
        public ColunaTotal Valor5PercentualHeader
        {
            get => _Valor5PercentualHeader;
            set
            {
                if (Equals(_Valor5PercentualHeader, value))
                    return;

                _Valor5PercentualHeader = value;
                OnPropertyChanged(nameof(Valor5PercentualHeader));
            }
        }

        private ColunaTotal _PedidosHeader;
        public ColunaTotal PedidosHeader
        {
            get => _PedidosHeader;
            set
            {
                if (Equals(_PedidosHeader, value))
                    return;

                _PedidosHeader = value;
                OnPropertyChanged(nameof(PedidosHeader));
            }
        }

        private ColunaTotal _ProdutosHeader;
        public ColunaTotal ProdutosHeader
        {
            get => _ProdutosHeader;
            set
            {
                if (Equals(_ProdutosHeader, value))
                    return;

                _ProdutosHeader = value;
                OnPropertyChanged(nameof(ProdutosHeader));
            }
        }

        private ColunaTotal _ClientesHeader;
        public ColunaTotal ClientesHeader
        {
            get => _ClientesHeader;
            set
            {
                if (Equals(_ClientesHeader, value))
                    return;

                _ClientesHeader = value;
                OnPropertyChanged(nameof(ClientesHeader));
            }
        }

        private ColunaTotal _MargemHeader;
        public ColunaTotal MargemHeader
        {
            get => _MargemHeader;
            set
            {
                if (Equals(_MargemHeader, value))
                    return;

                _MargemHeader = value;
                OnPropertyChanged(nameof(MargemHeader));
            }
        }

        private ColunaTotal _TicketMedioHeader;
        public ColunaTotal TicketMedioHeader
        {
            get => _TicketMedioHeader;
            set
            {
                if (Equals(_TicketMedioHeader, value))
                    return;

                _TicketMedioHeader = value;
                OnPropertyChanged(nameof(TicketMedioHeader));
            }
        }

        private ColunaTotal _PrecoMedioProdutoHeader;
        public ColunaTotal PrecoMedioProdutoHeader
        {
            get => _PrecoMedioProdutoHeader;
            set
            {
                if (Equals(_PrecoMedioProdutoHeader, value))
                    return;

                _PrecoMedioProdutoHeader = value;
                OnPropertyChanged(nameof(PrecoMedioProdutoHeader));
            }
        }

        /// <summary>
        /// Starts true so columns are visible by default; VisibilidadeColunas later sets it from
        /// the database's PossuiValor flag.
        /// </summary>
        private bool _ValorVisivel = true;
        public bool ValorVisivel
        {
            get => _ValorVisivel;
            set
            {
                if (_ValorVisivel == value)
                    return;

                _ValorVisivel = value;
                // Margem, ticket médio and preço médio columns all depend on ValorVisivel, so
                // their notifications are raised here together with the percentage column before
                // the property's own notification.
                OnPropertyChanged(nameof(ValorPercentualVisivel));
                OnPropertyChanged(nameof(MargemVisivel));
                OnPropertyChanged(nameof(TicketMedioVisivel));
                OnPropertyChanged(nameof(PrecoMedioProdutoVisivel));
                OnPropertyChanged(nameof(ValorVisivel));
            }
        }

        /// <summary>
        /// A percentage column is shown only when its base column is visible and the percentage
        /// toggle is on; with ValorVisivel true and ExibeColunasPercentual false the % Valor column
        /// is hidden.
        /// </summary>
        [DependsOn(nameof(ValorVisivel), nameof(ExibeColunasPercentual))]
        public bool ValorPercentualVisivel => ValorVisivel && ExibeColunasPercentual;

        private bool _RentabilidadeVisivel = true;
        public bool RentabilidadeVisivel
        {
            get => _RentabilidadeVisivel;
            set
            {
                if (_RentabilidadeVisivel == value)
                    return;

                _RentabilidadeVisivel = value;
                // Margin needs both value and rentabilidade, so clearing either one hides the
                // margin column.
                OnPropertyChanged(nameof(RentabilidadePercentualVisivel));
                OnPropertyChanged(nameof(MargemVisivel));
                OnPropertyChanged(nameof(RentabilidadeVisivel));
            }
        }

        [DependsOn(nameof(RentabilidadeVisivel), nameof(ExibeColunasPercentual))]
        public bool RentabilidadePercentualVisivel => RentabilidadeVisivel && ExibeColunasPercentual;

        private bool _QuantidadeVisivel = true;
        public bool QuantidadeVisivel
        {
            get => _QuantidadeVisivel;
            set
            {
                if (_QuantidadeVisivel == value)
                    return;

                _QuantidadeVisivel = value;
                OnPropertyChanged(nameof(QuantidadePercentualVisivel));
                OnPropertyChanged(nameof(QuantidadeVisivel));
            }
        }

        [DependsOn(nameof(QuantidadeVisivel), nameof(ExibeColunasPercentual))]
        public bool QuantidadePercentualVisivel => QuantidadeVisivel && ExibeColunasPercentual;

        private bool _QuilosVisivel = true;
        public bool QuilosVisivel
        {
            get => _QuilosVisivel;
            set
            {
                if (_QuilosVisivel == value)
                    return;

                _QuilosVisivel = value;
                OnPropertyChanged(nameof(QuilosPercentualVisivel));
                OnPropertyChanged(nameof(QuilosVisivel));
            }
        }

        [DependsOn(nameof(QuilosVisivel), nameof(ExibeColunasPercentual))]
        public bool QuilosPercentualVisivel => QuilosVisivel && ExibeColunasPercentual;

        private bool _LitrosVisivel = true;
        public bool LitrosVisivel
        {
            get => _LitrosVisivel;
            set
            {
                if (_LitrosVisivel == value)
                    return;

                _LitrosVisivel = value;
                OnPropertyChanged(nameof(LitrosPercentualVisivel));
                OnPropertyChanged(nameof(LitrosVisivel));
            }
        }

        [DependsOn(nameof(LitrosVisivel), nameof(ExibeColunasPercentual))]
        public bool LitrosPercentualVisivel => LitrosVisivel && ExibeColunasPercentual;

        private bool _MetrosVisivel = true;
        public bool MetrosVisivel
        {
            get => _MetrosVisivel;
            set
            {
                if (_MetrosVisivel == value)
                    return;

                _MetrosVisivel = value;
                OnPropertyChanged(nameof(MetrosPercentualVisivel));
                OnPropertyChanged(nameof(MetrosVisivel));
            }
        }

        [DependsOn(nameof(MetrosVisivel), nameof(ExibeColunasPercentual))]
        public bool MetrosPercentualVisivel => MetrosVisivel && ExibeColunasPercentual;

        private bool _Valor1Visivel = true;
        public bool Valor1Visivel
        {
            get => _Valor1Visivel;
            set
            {
                if (_Valor1Visivel == value)
                    return;

                _Valor1Visivel = value;
                OnPropertyChanged(nameof(Valor1PercentualVisivel));
                OnPropertyChanged(nameof(Valor1Visivel));
            }
        }

        [DependsOn(nameof(Valor1Visivel), nameof(ExibeColunasPercentual))]
        public bool Valor1PercentualVisivel => Valor1Visivel && ExibeColunasPercentual;

        private bool _Valor2Visivel = true;
        public bool Valor2Visivel
        {
            get => _Valor2Visivel;
            set
            {
                if (_Valor2Visivel == value)
                    return;

                _Valor2Visivel = value;
                OnPropertyChanged(nameof(Valor2PercentualVisivel));
                OnPropertyChanged(nameof(Valor2Visivel));
            }
        }

        [DependsOn(nameof(Valor2Visivel), nameof(ExibeColunasPercentual))]
        public bool Valor2PercentualVisivel => Valor2Visivel && ExibeColunasPercentual;

        private bool _Valor3Visivel = true;
        public bool Valor3Visivel
        {
            get => _Valor3Visivel;
            set
            {
                if (_Valor3Visivel == value)
                    return;

                _Valor3Visivel = value;
                OnPropertyChanged(nameof(Valor3PercentualVisivel));
                OnPropertyChanged(nameof(Valor3Visivel));
            }
        }

        [DependsOn(nameof(Valor3Visivel), nameof(ExibeColunasPercentual))]
        public bool Valor3PercentualVisivel => Valor3Visivel && ExibeColunasPercentual;

        private bool _Valor4Visivel = true;
        public bool Valor4Visivel
        {
            get => _Valor4Visivel;
            set
            {
                if (_Valor4Visivel == value)
                    return;

                _Valor4Visivel = value;
                OnPropertyChanged(nameof(Valor4PercentualVisivel));
                OnPropertyChanged(nameof(Valor4Visivel));
            }
        }

        [DependsOn(nameof(Valor4Visivel), nameof(ExibeColunasPercentual))]
        public bool Valor4PercentualVisivel => Valor4Visivel && ExibeColunasPercentual;

        private bool _Valor5Visivel = true;
        public bool Valor5Visivel
        {
            get => _Valor5Visivel;
            set
            {
                if (_Valor5Visivel == value)
                    return;

                _Valor5Visivel = value;
                OnPropertyChanged(nameof(Valor5PercentualVisivel));
                OnPropertyChanged(nameof(Valor5Visivel));
            }
        }

        [DependsOn(nameof(Valor5Visivel), nameof(ExibeColunasPercentual))]
        public bool Valor5PercentualVisivel => Valor5Visivel && ExibeColunasPercentual;

        /// <summary>
        /// Pedidos, Produtos and Clientes have no percentage column and are not touched by
        /// VisibilidadeColunas, so they keep their initial true value.
        /// </summary>
        private bool _PedidosVisivel = true;
        public bool PedidosVisivel
        {
            get => _PedidosVisivel;
            set
            {
                if (_PedidosVisivel == value)
                    return;

                _PedidosVisivel = value;
                OnPropertyChanged(nameof(PedidosVisivel));
            }
        }

        private bool _ProdutosVisivel = true;
        public bool ProdutosVisivel
        {
            get => _ProdutosVisivel;
            set
            {
                if (_ProdutosVisivel == value)
                    return;

                _ProdutosVisivel = value;
                OnPropertyChanged(nameof(ProdutosVisivel));
            }
        }

        private bool _ClientesVisivel = true;
        public bool ClientesVisivel
        {
            get => _ClientesVisivel;
            set
            {
                if (_ClientesVisivel == value)
                    return;

                _ClientesVisivel = value;
                OnPropertyChanged(nameof(ClientesVisivel));
            }
        }

        /// <summary>
        /// Margin is derived from value and rentabilidade, so both measures must be visible; the
        /// setters of ValorVisivel and RentabilidadeVisivel raise its notification.
        /// </summary>
        [DependsOn(nameof(ValorVisivel), nameof(RentabilidadeVisivel))]
        public bool MargemVisivel => ValorVisivel && RentabilidadeVisivel;

        [DependsOn(nameof(ValorVisivel))]
        public bool TicketMedioVisivel => ValorVisivel;

        [DependsOn(nameof(ValorVisivel))]
        public bool PrecoMedioProdutoVisivel => ValorVisivel;

        /// <summary>
        /// Starts false, so percentage columns are hidden until the toggle is turned on.
        /// </summary>
        private bool _ExibeColunasPercentual;
        public bool ExibeColunasPercentual
        {
            get => _ExibeColunasPercentual;
            set
            {
                if (_ExibeColunasPercentual == value)
                    return;

                // Every derived percentage visibility depends on this flag, so each one is
                // notified before the flag itself.
                _ExibeColunasPercentual = value;
                OnPropertyChanged(nameof(ValorPercentualVisivel));
                OnPropertyChanged(nameof(RentabilidadePercentualVisivel));
                OnPropertyChanged(nameof(QuantidadePercentualVisivel));
                OnPropertyChanged(nameof(QuilosPercentualVisivel));
                OnPropertyChanged(nameof(LitrosPercentualVisivel));
                OnPropertyChanged(nameof(MetrosPercentualVisivel));
                OnPropertyChanged(nameof(Valor1PercentualVisivel));
                OnPropertyChanged(nameof(Valor2PercentualVisivel));
                OnPropertyChanged(nameof(Valor3PercentualVisivel));
                OnPropertyChanged(nameof(Valor4PercentualVisivel));
                OnPropertyChanged(nameof(Valor5PercentualVisivel));
                OnPropertyChanged(nameof(ExibeColunasPercentual));
            }
        }

        /// <summary>
        /// Tab title uses the plural name from GetElemento, while Nome uses the singular from
        /// GetElementoFiltro.
        /// </summary>
        [DependsOn(nameof(_tipoPeriodo), nameof(_virtualDatabase))]
        public string NomeAba => ElementoFactory.GetElemento(_tipoPeriodo, _virtualDatabase).NomePlural;

        private bool _PainelVisivel;
        public bool PainelVisivel
        {
            get => _PainelVisivel;
            set
            {
                if (_PainelVisivel == value)
                    return;

                _PainelVisivel = value;
                OnPropertyChanged(nameof(PainelVisivel));
            }
        }

        /// <summary>
        /// This view reports that it has no side panel and no search, so callers are expected not
        /// to offer those for it.
        /// </summary>
        public bool PossuiPainel => false;

        /// <summary>
        /// Order matters: the grid must be created by InitializeComponent before anything binds to
        /// it, and _tipoPeriodo and _virtualDatabase are stored before the Loaded event can trigger
        /// a refresh that reads them.
        /// </summary>
        public RelatorioVendasPeriodo(VirtualDatabase.DataModel.Database database, bool permiteExportar, eTipoSelecao tipoPeriodo)
        {
            InitializeComponent();
            _virtualDatabase = database;

            // Subscribing before the first refresh ensures progress reported during the initial
            // load reaches Progresso.
            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            _tipoPeriodo = tipoPeriodo;
            // With None the grid offers no clipboard copy; with IncludeHeader copied rows carry
            // the column headers.
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
        }

        /// <summary>
        /// Mirrors each reported fraction into the bound Progresso property, which skips
        /// notification when the value is unchanged.
        /// </summary>
        private void _progresso_ProgressChanged(object sender, double e) => Progresso = e;

        /// <summary>
        /// Async void event handler that reruns the full refresh.
        /// </summary>
        private async void _virtualDatabase_BancoAtualizado(object sender, EventArgs e) => await AtualizaAsync();

        /// <summary>
        /// Refresh sequence: reset progress, flag loading, build rows off the UI thread, publish a
        /// fresh visible copy, recompute header totals, clear the loading flag, then notify
        /// listeners. An exception from the worker surfaces at the await and leaves Carregando
        /// true, since the reset step is not reached.
        /// </summary>
        public async Task AtualizaAsync()
        {
            // Resetting first keeps a finished bar from a previous run from showing at the start
            // of a new one.
            Progresso = 0;

            Carregando = true;

            // Grouping every sale into periods can be slow, so it runs on a thread-pool thread;
            // the assignment to _repositorio happens there, and the await resumes on the UI thread
            // before the bound properties are touched.
            await Task.Run(() =>
            {
                // Lista groups the database rows using GetPeriodoFromData as the key function and
                // reports progress through _progresso; the result is sorted ascending by Periodo
                // so the grid reads chronologically.
                return _repositorio = RelatorioVendasPeriodoList.Lista(_virtualDatabase, GetPeriodoFromData, _progresso).OrderBy(x => x.Periodo).ToList();
            });

            // ToList copies the rows into a new list, so the reference differs from the previous
            // one and the setter raises its notification even when the contents match.
            RepositorioVisivel = _repositorio.ToList();

            // Must come after RepositorioVisivel is set, because CarregaTotais sums that list.
            CarregaTotais();

            Carregando = false;

            // Raised last, after rows and totals are both in place, so listeners see consistent
            // data.
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Maps a single sale date to the period that contains it, according to _tipoPeriodo; the
        /// grouping in AtualizaAsync calls it for each date it processes.
        /// </summary>
        private Periodo GetPeriodoFromData(DateOnly data)
        {
            // Dia gives a one-day Periodo whose start and end are the same date; Semana depends on
            // the database's PeriodoPermitido as well as the date; Ano is built from the year
            // alone; any other selection type throws ArgumentException, which would abort the
            // refresh.
            return _tipoPeriodo switch
            {
                eTipoSelecao.Dia => new Periodo(data, data),
                eTipoSelecao.Semana => Cyreren.Helpers.Datas.Semana.GetSemana(data, _virtualDatabase.PeriodoPermitido),
                eTipoSelecao.Mes => Cyreren.Helpers.Datas.Mes.GetMes(data),
                eTipoSelecao.Bimestre => Cyreren.Helpers.Datas.Bimestre.GetBimestre(data),
                eTipoSelecao.Trimestre => Cyreren.Helpers.Datas.Trimestre.GetTrimestre(data),
                eTipoSelecao.Semestre => Cyreren.Helpers.Datas.Semestre.GetSemestre(data),
                eTipoSelecao.Ano => new Cyreren.Helpers.Datas.Ano(data.Year),
                _ => throw new ArgumentException("Tipo de período não suportado", nameof(data))
            };
        }

        /// <summary>
        /// Fills every header from sums over RepositorioVisivel; headers for optional measures are
        /// only assigned when the database reports that measure, so they keep whatever value they
        /// had, null on first load, when it is absent.
        /// </summary>
        private void CarregaTotais()
        {
            var lista = RepositorioVisivel;

            // Number of period rows, used both as the count in the period header and to choose
            // between singular and plural naming.
            var periodos = lista.Count;

            var valorTotal = lista.Sum(v => v.ValorTotal);
            var rentabilidade = lista.Sum(v => v.RentabilidadeTotal);
            var quantidade = lista.Sum(v => v.Quantidade);
            var litros = lista.Sum(v => v.Litros);
            var quilos = lista.Sum(v => v.Quilos);
            var metros = lista.Sum(v => v.Metros);
            var valor1 = lista.Sum(v => v.Valor1);
            var valor2 = lista.Sum(v => v.Valor2);
            var valor3 = lista.Sum(v => v.Valor3);
            var valor4 = lista.Sum(v => v.Valor4);
            var valor5 = lista.Sum(v => v.Valor5);
            var elementoFiltro = ElementoFactory.GetElemento(_tipoPeriodo, _virtualDatabase);
            // A count of exactly one uses the singular name; zero or more than one use the plural,
            // so an empty result shows "0" followed by the plural name.
            var nomeEntidade = periodos > 1 ? elementoFiltro.NomePlural : elementoFiltro.NomeSingular;

            // Header pairs the singular element name as caption with text such as "3" plus the
            // lowercased plural name when there are three rows.
            PeriodoHeader = new ColunaTotal(elementoFiltro.NomeSingular, $@"{periodos} {nomeEntidade.ToLower()}");

            // Value and the KPIs derived from it (margin, average ticket, average product price)
            // are only computed when the database carries a value measure.
            if (_virtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor", valorTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                // Percentage columns show each row's share of the total, so the totals row always
                // shows the fixed text "100%".
                ValorPercentualHeader = new ColunaTotal("% Valor", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

                // Margin is computed from the summed value and summed rentabilidade of the visible
                // rows, not averaged per row.
                var margem = CalculadoraKPI.Margem(valorTotal, rentabilidade);
                MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);

                // Ticket médio and preço médio are computed by CalculadoraKPI from the whole
                // database, not from the row sums above.
                var ticketMedio = CalculadoraKPI.TicketMedio(_virtualDatabase);
                TicketMedioHeader = new ColunaTotal("Ticket médio", ticketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

                var precoMedio = CalculadoraKPI.PrecoMedio(_virtualDatabase);
                PrecoMedioProdutoHeader = new ColunaTotal("Preço médio de produto", precoMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            if (_virtualDatabase.PossuiRentabilidade)
            {
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", rentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Quantity has no Possui flag and is always filled.
            QuantidadeHeader = new ColunaTotal("Quantidade", quantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            QuantidadePercentualHeader = new ColunaTotal("% Quantidade", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            // Litres, kilos and metres use database-provided plural names as captions, and their
            // totals are formatted with two decimal places, unlike quantity.
            if (_virtualDatabase.PossuiLitros)
            {
                var nomeTipoLitros = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                LitrosHeader = new ColunaTotal(nomeTipoLitros, litros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                LitrosPercentualHeader = new ColunaTotal("% " + nomeTipoLitros, "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiQuilos)
            {
                var nomeTipoQuilos = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                QuilosHeader = new ColunaTotal(nomeTipoQuilos, quilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                QuilosPercentualHeader = new ColunaTotal("% " + nomeTipoQuilos, "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiMetros)
            {
                var nomeTipoMetros = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                MetrosHeader = new ColunaTotal(nomeTipoMetros, metros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                MetrosPercentualHeader = new ColunaTotal("% " + nomeTipoMetros, "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // The five generic value measures use captions from DescricaoTipoPlural and money
            // formatting, each only when its Possui flag is set.
            if (_virtualDatabase.PossuiValor1)
            {
                var nomeTipoValor1 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                Valor1Header = new ColunaTotal(nomeTipoValor1, valor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor1PercentualHeader = new ColunaTotal("% " + nomeTipoValor1, "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor2)
            {
                var nomeTipoValor2 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                Valor2Header = new ColunaTotal(nomeTipoValor2, valor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor2PercentualHeader = new ColunaTotal("% " + nomeTipoValor2, "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor3)
            {
                var nomeTipoValor3 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                Valor3Header = new ColunaTotal(nomeTipoValor3, valor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor3PercentualHeader = new ColunaTotal("% " + nomeTipoValor3, "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor4)
            {
                var nomeTipoValor4 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                Valor4Header = new ColunaTotal(nomeTipoValor4, valor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor4PercentualHeader = new ColunaTotal("% " + nomeTipoValor4, "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor5)
            {
                var nomeTipoValor5 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                Valor5Header = new ColunaTotal(nomeTipoValor5, valor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor5PercentualHeader = new ColunaTotal("% " + nomeTipoValor5, "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Sums over _repositorio, which at this point holds the same rows as
            // RepositorioVisivel because AtualizaAsync just copied one into the other.
            var numeroPedidos = _repositorio.Sum(r => r.Pedidos);
            PedidosHeader = new ColunaTotal("Pedidos", numeroPedidos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            // Product and client counts come straight from the database collections, so they are
            // not restricted to the rows shown.
            var numeroProdutos = _virtualDatabase.Produtos.Count();
            ProdutosHeader = new ColunaTotal("Produtos", numeroProdutos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            var numeroClientes = _virtualDatabase.Clientes.Count();
            ClientesHeader = new ColunaTotal("Clientes", numeroClientes.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
        }

        /// <summary>
        /// Aligns the per-measure column toggles with the measures present in the database;
        /// quantity, pedidos, produtos and clientes are left as they are.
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
        }

        /// <summary>
        /// Load entry point: refresh data first, then set column visibility, then reveal the grid,
        /// so the grid appears with both rows and headers filled. Being async void, failures must
        /// be caught here, so they are logged and the grid simply stays hidden.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Log.Information("[Relatório de vendas por mês]: Iniciando...");
                // If the refresh throws, the remaining steps are skipped and DataGridVisivel stays
                // false.
                await AtualizaAsync();
                VisibilidadeColunas();
                // Grid is revealed only after visibility is set, so columns for absent measures
                // are already hidden when it first appears.
                DataGridVisivel = true;
                Log.Information("[Relatório de vendas por mês]: Finalizado");
            }
            catch (Exception ex)
            {
                // Exception is logged and not rethrown, so the control stays open without data.
                Log.Error(ex, "[Relatório de vendas por mês]: Erro");
            }
            finally
            {
                Log.Information("[Relatório de vendas por mês]: Concluído");
            }
        }

        public IEnumerable<Filtro> FiltrosSelecionados()
        {
            throw new Exception();
        }

        /// <summary>
        /// Empty on purpose alongside PermiteBusca being false; there is nothing to filter in this
        /// view.
        /// </summary>
        public void Busca(string termo) { }

        /// <summary>
        /// Export text is taken from the grid's current contents through the GetCSVFromObject
        /// extension.
        /// </summary>
        public string GetCSVContent()
        {
            return dataGrid.GetCSVFromObject();
        }

        /// <summary>
        /// Turns the current grid selection into one combined period for DataSelecionada listeners;
        /// multiple rows become a single span from the earliest start to the latest end.
        /// </summary>
        private void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The handler bails out silently if raised by anything other than a DataGrid.
            var grid = sender as DataGrid;
            if (grid == null)
                return;

            var selecionados = grid.SelectedItems.Cast<RelatorioVendasPeriodoList>()?.ToList();

            // Clearing the selection notifies listeners with null arguments so they can drop any
            // period they were filtering on.
            if (selecionados == null || selecionados.Count == 0)
            {
                DataSelecionada.Invoke(this, null);
                return;
            }
            // Min and Max compare Periodo values, so selection order does not matter; picking the
            // third row then the first still yields the first as start.
            var primeiroMes = selecionados.Min(x => x.Periodo);
            var ultimoMes = selecionados.Max(x => x.Periodo);

            // If either bound is null, no event is raised for this selection change.
            if (primeiroMes == null || ultimoMes == null)
                return;

            // One selected row gives that period's own text; several give "first à last", for
            // example three monthly rows produce the first month's text, " à ", then the third
            // month's text.
            var descricao = selecionados.Count == 1 ? primeiroMes.ToString() : $"{primeiroMes} à {ultimoMes}";
            // Combined span runs from the earliest period's start to the latest period's end, so
            // any unselected rows between them are included too.
            var mes = new Periodo(primeiroMes.Inicial, ultimoMes.Final);

            DataSelecionada.Invoke(this, new DataSelecionadaRelatorioEventArgs(descricao, mes));
        }

        /// <summary>
        /// Delegates to the grid's Copiar extension, which uses the grid's clipboard mode set in
        /// the constructor.
        /// </summary>
        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGrid.Copiar();
        }

        /// <summary>
        /// Writes the rows currently bound to the grid to an Excel file at the given path; the grid
        /// is required because it shapes the table's columns.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
        {
            if (dataGrid == null)
                throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));

            // The using block awaits the save inside it, so the DataTable is disposed only after
            // the file has been written.
            using (var dataTable = dataGrid.ToDataTable(RepositorioVisivel))
            {
                await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
            }
        }
    }
}
