/*
 * Shows sales totals with one row per group of client branches, and turns the rows the user
 * selects into client filters. AtualizaAsync builds the full row list on a worker thread from the
 * shared Database and keeps it in _repositorio. It copies that list into RepositorioVisivel, which
 * Busca later narrows. CarregaTotais then rebuilds every ColunaTotal header from whichever rows
 * are visible. Capability flags on the Database decide which value columns and headers exist, and
 * each visibility setter also raises PropertyChanged for the percentage, margin and KPI columns
 * that depend on it. Busca and CarregaTotais read _repositorio, so they need a finished
 * AtualizaAsync first.
 */
using Serilog;
using System;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    public partial class RelatorioVendasClienteFiliaisAgrupadas : UserControl, IRelatorioVendas, INotifyPropertyChanged
    {
        /// <summary>
        /// Source of the rows and the capability flags (PossuiValor, PossuiLitros and so on). It
        /// also supplies the unit descriptions, the date range, and the client list that selection
        /// maps back to. It is assigned once in the constructor and never replaced.
        /// </summary>
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
        /// <summary>
        /// Full, unfiltered result of the last AtualizaAsync. It stays null until the first load
        /// finishes, and both Busca and the selecaoTodos test in CarregaTotais dereference it.
        /// </summary>
        private List<RelatorioVendasClienteFiliaisAgrupadasList> _repositorio;
        /// <summary>
        /// Created on the UI thread in the constructor, so Progress&lt;T&gt; captures that thread's
        /// SynchronizationContext and runs ProgressChanged there, even when Lista reports from the
        /// Task.Run worker.
        /// </summary>
        private readonly Progress<double> _progresso;

        /// <summary>
        /// Raised by dataGrid_SelectionChanged with one ClienteFilial filter for every client that
        /// shares a CNPJ root with the selected rows. An empty selection sends an empty list.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        /// <summary>
        /// Raised at the end of AtualizaAsync, after the rows and the header totals are both up to
        /// date, so listeners see consistent data.
        /// </summary>
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        /// <summary>
        /// Raised through OnPropertyChanged by every setter below, and by several setters on behalf
        /// of derived properties that have no setter of their own.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        List<RelatorioVendasClienteFiliaisAgrupadasList> _RepositorioVisivel;
        /// <summary>
        /// Rows the grid shows and CarregaTotais sums. AtualizaAsync fills it with a copy of the
        /// whole list, and Busca fills it with a filtered list.
        /// </summary>
        public List<RelatorioVendasClienteFiliaisAgrupadasList> RepositorioVisivel
        {
            get
            {
                return _RepositorioVisivel;
            }
            set
            {
                // The static Equals falls back to reference equality for List, so assigning a new
                // list with the same items still raises PropertyChanged and rebinds the grid.
                if (Equals(_RepositorioVisivel, value))
                {
                    return;
                }

                _RepositorioVisivel = value;
                OnPropertyChanged("RepositorioVisivel");
            }
        }

        Boolean _Carregando;
        /// <summary>
        /// True only while AtualizaAsync is running, from before the worker task starts until after
        /// the totals are rebuilt.
        /// </summary>
        public Boolean Carregando
        {
            get
            {
                return _Carregando;
            }
            set
            {
                if (_Carregando == value)
                {
                    return;
                }

                _Carregando = value;
                OnPropertyChanged("Carregando");
            }
        }

        Boolean _DataGridVisivel;
        /// <summary>
        /// Starts false and is set true by UserControl_Loaded only after the first load and the
        /// column-visibility pass, so the grid is never shown with the default column flags.
        /// </summary>
        public Boolean DataGridVisivel
        {
            get
            {
                return _DataGridVisivel;
            }
            set
            {
                if (_DataGridVisivel == value)
                {
                    return;
                }

                _DataGridVisivel = value;
                OnPropertyChanged("DataGridVisivel");
            }
        }

        Double _Progresso;
        /// <summary>
        /// Progress value passed on from _progresso. AtualizaAsync resets it to 0 before each load,
        /// and its scale is whatever Lista reports.
        /// </summary>
        public Double Progresso
        {
            get
            {
                return _Progresso;
            }
            set
            {
                // Exact double comparison, so a repeated identical report raises no notification.
                if (_Progresso == value)
                {
                    return;
                }

                _Progresso = value;
                OnPropertyChanged("Progresso");
            }
        }

        DataGridClipboardCopyMode _TipoCopiaDatagrid;
        /// <summary>
        /// Clipboard mode bound to the grid. Permissoes sets it once from the constructor's
        /// permiteExportar argument.
        /// </summary>
        public DataGridClipboardCopyMode TipoCopiaDatagrid
        {
            get
            {
                return _TipoCopiaDatagrid;
            }
            set
            {
                if (_TipoCopiaDatagrid == value)
                {
                    return;
                }

                _TipoCopiaDatagrid = value;
                OnPropertyChanged("TipoCopiaDatagrid");
            }
        }

        ColunaTotal _ColunaClientesHeader;
        /// <summary>
        /// First-column header, holding the count of visible rows with a singular or plural noun.
        /// CarregaTotais rebuilds it on every call.
        /// </summary>
        public ColunaTotal ColunaClientesHeader
        {
            get
            {
                return _ColunaClientesHeader;
            }
            set
            {
                // Whether a rebuilt header raises PropertyChanged depends on how ColunaTotal
                // defines equality. Every header property below uses the same check.
                if (Equals(_ColunaClientesHeader, value))
                {
                    return;
                }

                _ColunaClientesHeader = value;
                OnPropertyChanged("ColunaClientesHeader");
            }
        }

        ColunaTotal _ColunaFiliaisHeader;
        /// <summary>
        /// Header for the column labelled "Clientes". Its total is the sum of the Filiais counts
        /// over the visible rows, not the number of rows.
        /// </summary>
        public ColunaTotal ColunaFiliaisHeader
        {
            get
            {
                return _ColunaFiliaisHeader;
            }
            set
            {
                if (Equals(_ColunaFiliaisHeader, value))
                {
                    return;
                }

                _ColunaFiliaisHeader = value;
                OnPropertyChanged("ColunaFiliaisHeader");
            }
        }

        ColunaTotal _ColunaValorHeader;
        /// <summary>
        /// Set only when _virtualDatabase.PossuiValor is true. Otherwise it keeps its earlier
        /// value, or null if it was never assigned.
        /// </summary>
        public ColunaTotal ColunaValorHeader
        {
            get
            {
                return _ColunaValorHeader;
            }
            set
            {
                if (Equals(_ColunaValorHeader, value))
                {
                    return;
                }

                _ColunaValorHeader = value;
                OnPropertyChanged("ColunaValorHeader");
            }
        }

        ColunaTotal _ColunaValorPercentualHeader;
        /// <summary>
        /// Share of the value total. It shows exactly 1 when every row is visible and the sum of
        /// the rows' ValorPercentual otherwise, and it is set only when PossuiValor is true.
        /// </summary>
        public ColunaTotal ColunaValorPercentualHeader
        {
            get
            {
                return _ColunaValorPercentualHeader;
            }
            set
            {
                if (Equals(_ColunaValorPercentualHeader, value))
                {
                    return;
                }

                _ColunaValorPercentualHeader = value;
                OnPropertyChanged("ColunaValorPercentualHeader");
            }
        }

        ColunaTotal _ColunaRentabilidadeHeader;
        /// <summary>
        /// Summed Rentabilidade of the visible rows, assigned only when PossuiRentabilidade is
        /// true.
        /// </summary>
        public ColunaTotal ColunaRentabilidadeHeader
        {
            get
            {
                return _ColunaRentabilidadeHeader;
            }
            set
            {
                if (Equals(_ColunaRentabilidadeHeader, value))
                {
                    return;
                }

                _ColunaRentabilidadeHeader = value;
                OnPropertyChanged("ColunaRentabilidadeHeader");
            }
        }

        ColunaTotal _ColunaRentabilidadePercentualHeader;
        /// <summary>
        /// Rentabilidade share: 1 when every row is visible, otherwise the sum of the row shares.
        /// Assigned only under PossuiRentabilidade.
        /// </summary>
        public ColunaTotal ColunaRentabilidadePercentualHeader
        {
            get
            {
                return _ColunaRentabilidadePercentualHeader;
            }
            set
            {
                if (Equals(_ColunaRentabilidadePercentualHeader, value))
                {
                    return;
                }

                _ColunaRentabilidadePercentualHeader = value;
                OnPropertyChanged("ColunaRentabilidadePercentualHeader");
            }
        }

        ColunaTotal _ColunaQuantidadeHeader;
        /// <summary>
        /// Quantity total. Unlike the other measures it is rebuilt on every call with no capability
        /// check.
        /// </summary>
        public ColunaTotal ColunaQuantidadeHeader
        {
            get
            {
                return _ColunaQuantidadeHeader;
            }
            set
            {
                if (Equals(_ColunaQuantidadeHeader, value))
                {
                    return;
                }

                _ColunaQuantidadeHeader = value;
                OnPropertyChanged("ColunaQuantidadeHeader");
            }
        }

        ColunaTotal _ColunaQuantidadePercentualHeader;
        /// <summary>
        /// Quantity share. It also has no capability check, so it is always rebuilt.
        /// </summary>
        public ColunaTotal ColunaQuantidadePercentualHeader
        {
            get
            {
                return _ColunaQuantidadePercentualHeader;
            }
            set
            {
                if (Equals(_ColunaQuantidadePercentualHeader, value))
                {
                    return;
                }

                _ColunaQuantidadePercentualHeader = value;
                OnPropertyChanged("ColunaQuantidadePercentualHeader");
            }
        }

        ColunaTotal _ColunaQuilosHeader;
        /// <summary>
        /// Quilos total with two decimal places. The label comes from
        /// DescricaoTipoPlural(eTipo.Quilos), and it is set only when PossuiQuilos is true.
        /// </summary>
        public ColunaTotal ColunaQuilosHeader
        {
            get
            {
                return _ColunaQuilosHeader;
            }
            set
            {
                if (Equals(_ColunaQuilosHeader, value))
                {
                    return;
                }

                _ColunaQuilosHeader = value;
                OnPropertyChanged("ColunaQuilosHeader");
            }
        }

        ColunaTotal _ColunaQuilosPercentualHeader;
        /// <summary>
        /// Quilos share, labelled "% " plus the plural description, and set only under
        /// PossuiQuilos.
        /// </summary>
        public ColunaTotal ColunaQuilosPercentualHeader
        {
            get
            {
                return _ColunaQuilosPercentualHeader;
            }
            set
            {
                if (Equals(_ColunaQuilosPercentualHeader, value))
                {
                    return;
                }

                _ColunaQuilosPercentualHeader = value;
                OnPropertyChanged("ColunaQuilosPercentualHeader");
            }
        }

        ColunaTotal _ColunaLitrosHeader;
        /// <summary>
        /// Litros total with two decimal places, labelled by DescricaoTipoPlural(eTipo.Litros), and
        /// set only when PossuiLitros is true.
        /// </summary>
        public ColunaTotal ColunaLitrosHeader
        {
            get
            {
                return _ColunaLitrosHeader;
            }
            set
            {
                if (Equals(_ColunaLitrosHeader, value))
                {
                    return;
                }

                _ColunaLitrosHeader = value;
                OnPropertyChanged("ColunaLitrosHeader");
            }
        }

        ColunaTotal _ColunaLitrosPercentualHeader;
        /// <summary>
        /// Litros share, summed as double where the other shares are float, and set only under
        /// PossuiLitros.
        /// </summary>
        public ColunaTotal ColunaLitrosPercentualHeader
        {
            get
            {
                return _ColunaLitrosPercentualHeader;
            }
            set
            {
                if (Equals(_ColunaLitrosPercentualHeader, value))
                {
                    return;
                }

                _ColunaLitrosPercentualHeader = value;
                OnPropertyChanged("ColunaLitrosPercentualHeader");
            }
        }

        ColunaTotal _ColunaMetrosHeader;
        /// <summary>
        /// Metros total with two decimal places, labelled by DescricaoTipoPlural(eTipo.Metros), and
        /// set only when PossuiMetros is true.
        /// </summary>
        public ColunaTotal ColunaMetrosHeader
        {
            get
            {
                return _ColunaMetrosHeader;
            }
            set
            {
                if (Equals(_ColunaMetrosHeader, value))
                {
                    return;
                }

                _ColunaMetrosHeader = value;
                OnPropertyChanged("ColunaMetrosHeader");
            }
        }

        ColunaTotal _ColunaMetrosPercentualHeader;
        /// <summary>
        /// Metros share, set only under PossuiMetros.
        /// </summary>
        public ColunaTotal ColunaMetrosPercentualHeader
        {
            get
            {
                return _ColunaMetrosPercentualHeader;
            }
            set
            {
                if (Equals(_ColunaMetrosPercentualHeader, value))
                {
                    return;
                }

                _ColunaMetrosPercentualHeader = value;
                OnPropertyChanged("ColunaMetrosPercentualHeader");
            }
        }

        ColunaTotal _ColunaValor1Header;
        /// <summary>
        /// Money total of Valor1 under its configured plural description, assigned only when
        /// PossuiValor1 is true. Valor2 to Valor5 below follow the same pattern with their own
        /// flags.
        /// </summary>
        public ColunaTotal ColunaValor1Header
        {
            get
            {
                return _ColunaValor1Header;
            }
            set
            {
                if (Equals(_ColunaValor1Header, value))
                {
                    return;
                }

                _ColunaValor1Header = value;
                OnPropertyChanged("ColunaValor1Header");
            }
        }

        ColunaTotal _ColunaValor1PercentualHeader;
        /// <summary>
        /// Share of Valor1, labelled "% " plus the description, and assigned only when PossuiValor1
        /// is true.
        /// </summary>
        public ColunaTotal ColunaValor1PercentualHeader
        {
            get
            {
                return _ColunaValor1PercentualHeader;
            }
            set
            {
                if (Equals(_ColunaValor1PercentualHeader, value))
                {
                    return;
                }

                _ColunaValor1PercentualHeader = value;
                OnPropertyChanged("ColunaValor1PercentualHeader");
            }
        }

        ColunaTotal _ColunaValor2Header;
        /// <summary>
        /// Money total of Valor2, assigned only when PossuiValor2 is true.
        /// </summary>
        public ColunaTotal ColunaValor2Header
        {
            get
            {
                return _ColunaValor2Header;
            }
            set
            {
                if (Equals(_ColunaValor2Header, value))
                {
                    return;
                }

                _ColunaValor2Header = value;
                OnPropertyChanged("ColunaValor2Header");
            }
        }

        ColunaTotal _ColunaValor2PercentualHeader;
        /// <summary>
        /// Share of Valor2, assigned only when PossuiValor2 is true.
        /// </summary>
        public ColunaTotal ColunaValor2PercentualHeader
        {
            get
            {
                return _ColunaValor2PercentualHeader;
            }
            set
            {
                if (Equals(_ColunaValor2PercentualHeader, value))
                {
                    return;
                }

                _ColunaValor2PercentualHeader = value;
                OnPropertyChanged("ColunaValor2PercentualHeader");
            }
        }

        ColunaTotal _ColunaValor3Header;
        /// <summary>
        /// Money total of Valor3, assigned only when PossuiValor3 is true.
        /// </summary>
        public ColunaTotal ColunaValor3Header
        {
            get
            {
                return _ColunaValor3Header;
            }
            set
            {
                if (Equals(_ColunaValor3Header, value))
                {
                    return;
                }

                _ColunaValor3Header = value;
                OnPropertyChanged("ColunaValor3Header");
            }
        }

        ColunaTotal _ColunaValor3PercentualHeader;
        /// <summary>
        /// Share of Valor3, assigned only when PossuiValor3 is true.
        /// </summary>
        public ColunaTotal ColunaValor3PercentualHeader
        {
            get
            {
                return _ColunaValor3PercentualHeader;
            }
            set
            {
                if (Equals(_ColunaValor3PercentualHeader, value))
                {
                    return;
                }

                _ColunaValor3PercentualHeader = value;
                OnPropertyChanged("ColunaValor3PercentualHeader");
            }
        }

        ColunaTotal _ColunaValor4Header;
        /// <summary>
        /// Money total of Valor4, assigned only when PossuiValor4 is true.
        /// </summary>
        public ColunaTotal ColunaValor4Header
        {
            get
            {
                return _ColunaValor4Header;
            }
            set
            {
                if (Equals(_ColunaValor4Header, value))
                {
                    return;
                }

                _ColunaValor4Header = value;
                OnPropertyChanged("ColunaValor4Header");
            }
        }

        ColunaTotal _ColunaValor4PercentualHeader;
        /// <summary>
        /// Share of Valor4, assigned only when PossuiValor4 is true.
        /// </summary>
        public ColunaTotal ColunaValor4PercentualHeader
        {
            get
            {
                return _ColunaValor4PercentualHeader;
            }
            set
            {
                if (Equals(_ColunaValor4PercentualHeader, value))
                {
                    return;
                }

                _ColunaValor4PercentualHeader = value;
                OnPropertyChanged("ColunaValor4PercentualHeader");
            }
        }

        ColunaTotal _ColunaValor5Header;
        /// <summary>
        /// Money total of Valor5, assigned only when PossuiValor5 is true.
        /// </summary>
        public ColunaTotal ColunaValor5Header
        {
            get
            {
                return _ColunaValor5Header;
            }
            set
            {
                if (Equals(_ColunaValor5Header, value))
                {
                    return;
                }

                _ColunaValor5Header = value;
                OnPropertyChanged("ColunaValor5Header");
            }
        }

        ColunaTotal _ColunaValor5PercentualHeader;
        /// <summary>
        /// Share of Valor5, assigned only when PossuiValor5 is true.
        /// </summary>
        public ColunaTotal ColunaValor5PercentualHeader
        {
            get
            {
                return _ColunaValor5PercentualHeader;
            }
            set
            {
                if (Equals(_ColunaValor5PercentualHeader, value))
                {
                    return;
                }

                _ColunaValor5PercentualHeader = value;
                OnPropertyChanged("ColunaValor5PercentualHeader");
            }
        }

        ColunaTotal _ColunaPedidosHeader;
        /// <summary>
        /// Summed order count, drawn with the KPI highlight. The same sum is the divisor for the
        /// average ticket.
        /// </summary>
        public ColunaTotal ColunaPedidosHeader
        {
            get
            {
                return _ColunaPedidosHeader;
            }
            set
            {
                if (Equals(_ColunaPedidosHeader, value))
                {
                    return;
                }

                _ColunaPedidosHeader = value;
                OnPropertyChanged("ColunaPedidosHeader");
            }
        }

        ColunaTotal _ColunaPedidosPercentualHeader;
        /// <summary>
        /// Share of orders: 1 when every row is visible, otherwise the sum of the rows'
        /// PedidosPercentual.
        /// </summary>
        public ColunaTotal ColunaPedidosPercentualHeader
        {
            get
            {
                return _ColunaPedidosPercentualHeader;
            }
            set
            {
                if (Equals(_ColunaPedidosPercentualHeader, value))
                {
                    return;
                }

                _ColunaPedidosPercentualHeader = value;
                OnPropertyChanged("ColunaPedidosPercentualHeader");
            }
        }

        ColunaTotal _ColunaProdutoHeader;
        /// <summary>
        /// Shows the total product count from the Database only when every row is visible. For a
        /// filtered view it shows "-", because the rows carry no product count to sum.
        /// </summary>
        public ColunaTotal ColunaProdutoHeader
        {
            get
            {
                return _ColunaProdutoHeader;
            }
            set
            {
                if (Equals(_ColunaProdutoHeader, value))
                {
                    return;
                }

                _ColunaProdutoHeader = value;
                OnPropertyChanged("ColunaProdutoHeader");
            }
        }

        ColunaTotal _ColunaMargemHeader;
        /// <summary>
        /// Overall margin, found as summed Rentabilidade divided by summed Valor. It is built only
        /// when PossuiValor is true.
        /// </summary>
        public ColunaTotal ColunaMargemHeader
        {
            get
            {
                return _ColunaMargemHeader;
            }
            set
            {
                if (Equals(_ColunaMargemHeader, value))
                {
                    return;
                }

                _ColunaMargemHeader = value;
                OnPropertyChanged("ColunaMargemHeader");
            }
        }

        ColunaTotal _ColunaTicketMedioHeader;
        /// <summary>
        /// Average order value, found as summed Valor divided by summed order count. It is built
        /// only when PossuiValor is true.
        /// </summary>
        public ColunaTotal ColunaTicketMedioHeader
        {
            get
            {
                return _ColunaTicketMedioHeader;
            }
            set
            {
                if (Equals(_ColunaTicketMedioHeader, value))
                {
                    return;
                }

                _ColunaTicketMedioHeader = value;
                OnPropertyChanged("ColunaTicketMedioHeader");
            }
        }

        ColunaTotal _ColunaDiasEntrePedidosHeader;
        /// <summary>
        /// Header value is always "-". The per-row figures are not combined into a total.
        /// </summary>
        public ColunaTotal ColunaDiasEntrePedidosHeader
        {
            get
            {
                return _ColunaDiasEntrePedidosHeader;
            }
            set
            {
                if (Equals(_ColunaDiasEntrePedidosHeader, value))
                {
                    return;
                }

                _ColunaDiasEntrePedidosHeader = value;
                OnPropertyChanged("ColunaDiasEntrePedidosHeader");
            }
        }

        ColunaTotal _ColunaValorPorMesHeader;
        /// <summary>
        /// Average value per month across the selected date range, from CalculadoraKPI. It is built
        /// only when PossuiValor is true.
        /// </summary>
        public ColunaTotal ColunaValorPorMesHeader
        {
            get
            {
                return _ColunaValorPorMesHeader;
            }
            set
            {
                if (Equals(_ColunaValorPorMesHeader, value))
                {
                    return;
                }

                _ColunaValorPorMesHeader = value;
                OnPropertyChanged("ColunaValorPorMesHeader");
            }
        }

        ColunaTotal _ColunaTempoDeVidaHeader;
        /// <summary>
        /// Header value is always "-", like the other per-row date KPIs.
        /// </summary>
        public ColunaTotal ColunaTempoDeVidaHeader
        {
            get
            {
                return _ColunaTempoDeVidaHeader;
            }
            set
            {
                if (Equals(_ColunaTempoDeVidaHeader, value))
                {
                    return;
                }

                _ColunaTempoDeVidaHeader = value;
                OnPropertyChanged("ColunaTempoDeVidaHeader");
            }
        }

        ColunaTotal _ColunaUltimaVendaHeader;
        /// <summary>
        /// Header value is always "-".
        /// </summary>
        public ColunaTotal ColunaUltimaVendaHeader
        {
            get
            {
                return _ColunaUltimaVendaHeader;
            }
            set
            {
                if (Equals(_ColunaUltimaVendaHeader, value))
                {
                    return;
                }

                _ColunaUltimaVendaHeader = value;
                OnPropertyChanged("ColunaUltimaVendaHeader");
            }
        }

        ColunaTotal _ColunaValorUltimaVendaHeader;
        /// <summary>
        /// Header value is always "-", and the header is built only when PossuiValor is true.
        /// </summary>
        public ColunaTotal ColunaValorUltimaVendaHeader
        {
            get
            {
                return _ColunaValorUltimaVendaHeader;
            }
            set
            {
                if (Equals(_ColunaValorUltimaVendaHeader, value))
                {
                    return;
                }

                _ColunaValorUltimaVendaHeader = value;
                OnPropertyChanged("ColunaValorUltimaVendaHeader");
            }
        }

        ColunaTotal _ColunaRepresentantesHeader;
        /// <summary>
        /// Shows the representative count from the Database when every row is visible, and "-"
        /// otherwise.
        /// </summary>
        public ColunaTotal ColunaRepresentantesHeader
        {
            get
            {
                return _ColunaRepresentantesHeader;
            }
            set
            {
                if (Equals(_ColunaRepresentantesHeader, value))
                {
                    return;
                }

                _ColunaRepresentantesHeader = value;
                OnPropertyChanged("ColunaRepresentantesHeader");
            }
        }

        ColunaTotal _ColunaCnpjHeader;
        /// <summary>
        /// Text column whose header value is always "-".
        /// </summary>
        public ColunaTotal ColunaCnpjHeader
        {
            get
            {
                return _ColunaCnpjHeader;
            }
            set
            {
                if (Equals(_ColunaCnpjHeader, value))
                {
                    return;
                }

                _ColunaCnpjHeader = value;
                OnPropertyChanged("ColunaCnpjHeader");
            }
        }

        ColunaTotal _ColunaCidadesHeader;
        /// <summary>
        /// Text column whose header value is always "-".
        /// </summary>
        public ColunaTotal ColunaCidadesHeader
        {
            get
            {
                return _ColunaCidadesHeader;
            }
            set
            {
                if (Equals(_ColunaCidadesHeader, value))
                {
                    return;
                }

                _ColunaCidadesHeader = value;
                OnPropertyChanged("ColunaCidadesHeader");
            }
        }

        ColunaTotal _ColunaEstadosHeader;
        /// <summary>
        /// Text column whose header value is always "-".
        /// </summary>
        public ColunaTotal ColunaEstadosHeader
        {
            get
            {
                return _ColunaEstadosHeader;
            }
            set
            {
                if (Equals(_ColunaEstadosHeader, value))
                {
                    return;
                }

                _ColunaEstadosHeader = value;
                OnPropertyChanged("ColunaEstadosHeader");
            }
        }

        ColunaTotal _ColunaCEPHeader;
        /// <summary>
        /// CarregaTotais never assigns this header, so it stays at its default unless set from
        /// outside the methods shown.
        /// </summary>
        public ColunaTotal ColunaCEPHeader
        {
            get
            {
                return _ColunaCEPHeader;
            }
            set
            {
                if (Equals(_ColunaCEPHeader, value))
                {
                    return;
                }

                _ColunaCEPHeader = value;
                OnPropertyChanged("ColunaCEPHeader");
            }
        }

        ColunaTotal _ColunaTelefonesHeader;
        /// <summary>
        /// Text column whose header value is always "-".
        /// </summary>
        public ColunaTotal ColunaTelefonesHeader
        {
            get
            {
                return _ColunaTelefonesHeader;
            }
            set
            {
                if (Equals(_ColunaTelefonesHeader, value))
                {
                    return;
                }

                _ColunaTelefonesHeader = value;
                OnPropertyChanged("ColunaTelefonesHeader");
            }
        }

        ColunaTotal _ColunaEmailsHeader;
        /// <summary>
        /// Text column whose header value is always "-".
        /// </summary>
        public ColunaTotal ColunaEmailsHeader
        {
            get
            {
                return _ColunaEmailsHeader;
            }
            set
            {
                if (Equals(_ColunaEmailsHeader, value))
                {
                    return;
                }

                _ColunaEmailsHeader = value;
                OnPropertyChanged("ColunaEmailsHeader");
            }
        }

        ColunaTotal _ColunaCampos1Header;
        /// <summary>
        /// Built by FormataColunaCampoAdicional, so it is null when eTipo.ClienteCampo1 is
        /// inactive. Otherwise it holds the count of distinct values. Campos2 to Campos5 work the
        /// same way with their own eTipo.
        /// </summary>
        public ColunaTotal ColunaCampos1Header
        {
            get
            {
                return _ColunaCampos1Header;
            }
            set
            {
                if (Equals(_ColunaCampos1Header, value))
                {
                    return;
                }

                _ColunaCampos1Header = value;
                OnPropertyChanged("ColunaCampos1Header");
            }
        }

        ColunaTotal _ColunaCampos2Header;
        /// <summary>
        /// Null when eTipo.ClienteCampo2 is inactive, otherwise the distinct-value count for that
        /// field.
        /// </summary>
        public ColunaTotal ColunaCampos2Header
        {
            get
            {
                return _ColunaCampos2Header;
            }
            set
            {
                if (Equals(_ColunaCampos2Header, value))
                {
                    return;
                }

                _ColunaCampos2Header = value;
                OnPropertyChanged("ColunaCampos2Header");
            }
        }

        ColunaTotal _ColunaCampos3Header;
        /// <summary>
        /// Null when eTipo.ClienteCampo3 is inactive, otherwise the distinct-value count.
        /// </summary>
        public ColunaTotal ColunaCampos3Header
        {
            get
            {
                return _ColunaCampos3Header;
            }
            set
            {
                if (Equals(_ColunaCampos3Header, value))
                {
                    return;
                }

                _ColunaCampos3Header = value;
                OnPropertyChanged("ColunaCampos3Header");
            }
        }

        ColunaTotal _ColunaCampos4Header;
        /// <summary>
        /// Null when eTipo.ClienteCampo4 is inactive, otherwise the distinct-value count.
        /// </summary>
        public ColunaTotal ColunaCampos4Header
        {
            get
            {
                return _ColunaCampos4Header;
            }
            set
            {
                if (Equals(_ColunaCampos4Header, value))
                {
                    return;
                }

                _ColunaCampos4Header = value;
                OnPropertyChanged("ColunaCampos4Header");
            }
        }

        ColunaTotal _ColunaCampos5Header;
        /// <summary>
        /// Null when eTipo.ClienteCampo5 is inactive, otherwise the distinct-value count.
        /// </summary>
        public ColunaTotal ColunaCampos5Header
        {
            get
            {
                return _ColunaCampos5Header;
            }
            set
            {
                if (Equals(_ColunaCampos5Header, value))
                {
                    return;
                }

                _ColunaCampos5Header = value;
                OnPropertyChanged("ColunaCampos5Header");
            }
        }

        Boolean _ColunaClientesVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never changes this flag, so the column stays visible unless
        /// something outside sets it.
        /// </summary>
        public Boolean ColunaClientesVisivel
        {
            get
            {
                return _ColunaClientesVisivel;
            }
            set
            {
                if (_ColunaClientesVisivel == value)
                {
                    return;
                }

                _ColunaClientesVisivel = value;
                OnPropertyChanged("ColunaClientesVisivel");
            }
        }

        Boolean _ColunaFiliaisVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never changes this flag either, so it keeps its default of true.
        /// </summary>
        public Boolean ColunaFiliaisVisivel
        {
            get
            {
                return _ColunaFiliaisVisivel;
            }
            set
            {
                if (_ColunaFiliaisVisivel == value)
                {
                    return;
                }

                _ColunaFiliaisVisivel = value;
                OnPropertyChanged("ColunaFiliaisVisivel");
            }
        }

        Boolean _ColunaValorVisivel = true;
        /// <summary>
        /// Set from PossuiValor. Five read-only properties derive from it: the value percentage,
        /// margin, average ticket, value per month and value of last sale.
        /// </summary>
        public Boolean ColunaValorVisivel
        {
            get
            {
                return _ColunaValorVisivel;
            }
            set
            {
                if (_ColunaValorVisivel == value)
                {
                    return;
                }

                _ColunaValorVisivel = value;

                // These derived properties have no backing field or setter, so this setter must
                // raise their notifications. A new property computed from ColunaValorVisivel has
                // to be added to this list, or its binding will go stale.
                OnPropertyChanged("ColunaValorPercentualVisivel");
                OnPropertyChanged("ColunaMargemVisivel");
                OnPropertyChanged("ColunaTicketMedioVisivel");
                OnPropertyChanged("ColunaValorPorMesVisivel");
                OnPropertyChanged("ColunaValorUltimaVendaVisivel");

                OnPropertyChanged("ColunaValorVisivel");
            }
        }

        /// <summary>
        /// True only when the value column is shown and ExibeColunasPercentual is on. Both setters
        /// raise notifications for it.
        /// </summary>
        public Boolean ColunaValorPercentualVisivel
        {
            // Quando não há coluna de valor, a coluna percentual também impossibilitada
            get => ColunaValorVisivel && ExibeColunasPercentual;
        }

        Boolean _ColunaRentabilidadeVisivel = true;
        /// <summary>
        /// Set from PossuiRentabilidade. Both the rentabilidade percentage and the margin column
        /// read it, so its setter notifies both.
        /// </summary>
        public Boolean ColunaRentabilidadeVisivel
        {
            get
            {
                return _ColunaRentabilidadeVisivel;
            }
            set
            {
                if (_ColunaRentabilidadeVisivel == value)
                {
                    return;
                }

                _ColunaRentabilidadeVisivel = value;

                // Margin needs both value and rentabilidade, so changing either flag must re-raise
                // ColunaMargemVisivel.
                OnPropertyChanged("ColunaRentabilidadePercentualVisivel");
                OnPropertyChanged("ColunaMargemVisivel");

                OnPropertyChanged("ColunaRentabilidadeVisivel");
            }
        }

        /// <summary>
        /// True only when the rentabilidade column is shown and percentages are enabled.
        /// </summary>
        public Boolean ColunaRentabilidadePercentualVisivel
        {
            // Quando não há coluna de rentabilidade, a coluna percentual também impossibilitada
            get => ColunaRentabilidadeVisivel && ExibeColunasPercentual;
        }

        Boolean _ColunaQuantidadeVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never assigns this flag, matching CarregaTotais, which always
        /// computes the quantity total.
        /// </summary>
        public Boolean ColunaQuantidadeVisivel
        {
            get
            {
                return _ColunaQuantidadeVisivel;
            }
            set
            {
                if (_ColunaQuantidadeVisivel == value)
                {
                    return;
                }

                _ColunaQuantidadeVisivel = value;
                // Notifies the derived percentage column before the flag itself, the same order
                // the other measure setters use.
                OnPropertyChanged("ColunaQuantidadePercentualVisivel");

                OnPropertyChanged("ColunaQuantidadeVisivel");
            }
        }

        /// <summary>
        /// True only when quantity is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaQuantidadePercentualVisivel
        {
            get => ColunaQuantidadeVisivel && ExibeColunasPercentual;
        }

        Boolean _ColunaQuilosVisivel = true;
        /// <summary>
        /// Set from PossuiQuilos in VisibilidadeColunas.
        /// </summary>
        public Boolean ColunaQuilosVisivel
        {
            get
            {
                return _ColunaQuilosVisivel;
            }
            set
            {
                if (_ColunaQuilosVisivel == value)
                {
                    return;
                }

                _ColunaQuilosVisivel = value;
                // Re-raises the dependent quilos percentage column.
                OnPropertyChanged("ColunaQuilosPercentualVisivel");

                OnPropertyChanged("ColunaQuilosVisivel");
            }
        }

        /// <summary>
        /// True only when quilos is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaQuilosPercentualVisivel
        {
            // Quando não há coluna de quilos, a coluna percentual também impossibilitada
            get => ColunaQuilosVisivel && ExibeColunasPercentual;
        }

        Boolean _ColunaLitrosVisivel = true;
        /// <summary>
        /// Set from PossuiLitros in VisibilidadeColunas.
        /// </summary>
        public Boolean ColunaLitrosVisivel
        {
            get
            {
                return _ColunaLitrosVisivel;
            }
            set
            {
                if (_ColunaLitrosVisivel == value)
                {
                    return;
                }

                _ColunaLitrosVisivel = value;
                // Re-raises the dependent litros percentage column.
                OnPropertyChanged("ColunaLitrosPercentualVisivel");

                OnPropertyChanged("ColunaLitrosVisivel");
            }
        }

        /// <summary>
        /// True only when litros is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaLitrosPercentualVisivel
        {
            get => ColunaLitrosVisivel && ExibeColunasPercentual;
        }

        Boolean _ColunaMetrosVisivel = true;
        /// <summary>
        /// Set from PossuiMetros in VisibilidadeColunas.
        /// </summary>
        public Boolean ColunaMetrosVisivel
        {
            get
            {
                return _ColunaMetrosVisivel;
            }
            set
            {
                if (_ColunaMetrosVisivel == value)
                {
                    return;
                }

                _ColunaMetrosVisivel = value;
                // Re-raises the dependent metros percentage column.
                OnPropertyChanged("ColunaMetrosPercentualVisivel");

                OnPropertyChanged("ColunaMetrosVisivel");
            }
        }

        /// <summary>
        /// True only when metros is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaMetrosPercentualVisivel
        {
            get => ColunaMetrosVisivel && ExibeColunasPercentual;
        }


        Boolean _ColunaValor1Visivel = true;
        /// <summary>
        /// Set from PossuiValor1. Valor2 to Valor5 follow with their own flags.
        /// </summary>
        public Boolean ColunaValor1Visivel
        {
            get
            {
                return _ColunaValor1Visivel;
            }
            set
            {
                if (_ColunaValor1Visivel == value)
                {
                    return;
                }

                _ColunaValor1Visivel = value;
                // Re-raises the dependent Valor1 percentage column.
                OnPropertyChanged("ColunaValor1PercentualVisivel");

                OnPropertyChanged("ColunaValor1Visivel");
            }
        }

        /// <summary>
        /// True only when Valor1 is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaValor1PercentualVisivel
        {
            get => ColunaValor1Visivel && ExibeColunasPercentual;
        }

        Boolean _ColunaValor2Visivel = true;
        /// <summary>
        /// Set from PossuiValor2 in VisibilidadeColunas.
        /// </summary>
        public Boolean ColunaValor2Visivel
        {
            get
            {
                return _ColunaValor2Visivel;
            }
            set
            {
                if (_ColunaValor2Visivel == value)
                {
                    return;
                }

                _ColunaValor2Visivel = value;
                // Re-raises the dependent Valor2 percentage column.
                OnPropertyChanged("ColunaValor2PercentualVisivel");

                OnPropertyChanged("ColunaValor2Visivel");
            }
        }

        /// <summary>
        /// True only when Valor2 is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaValor2PercentualVisivel
        {
            get => ColunaValor2Visivel && ExibeColunasPercentual;
        }

        Boolean _ColunaValor3Visivel = true;
        /// <summary>
        /// Set from PossuiValor3 in VisibilidadeColunas.
        /// </summary>
        public Boolean ColunaValor3Visivel
        {
            get
            {
                return _ColunaValor3Visivel;
            }
            set
            {
                if (_ColunaValor3Visivel == value)
                {
                    return;
                }

                _ColunaValor3Visivel = value;
                // Re-raises the dependent Valor3 percentage column.
                OnPropertyChanged("ColunaValor3PercentualVisivel");

                OnPropertyChanged("ColunaValor3Visivel");
            }
        }

        /// <summary>
        /// True only when Valor3 is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaValor3PercentualVisivel
        {
            get => ColunaValor3Visivel && ExibeColunasPercentual;
        }

        Boolean _ColunaValor4Visivel = true;
        /// <summary>
        /// Set from PossuiValor4 in VisibilidadeColunas.
        /// </summary>
        public Boolean ColunaValor4Visivel
        {
            get
            {
                return _ColunaValor4Visivel;
            }
            set
            {
                if (_ColunaValor4Visivel == value)
                {
                    return;
                }

                _ColunaValor4Visivel = value;
                // Re-raises the dependent Valor4 percentage column.
                OnPropertyChanged("ColunaValor4PercentualVisivel");

                OnPropertyChanged("ColunaValor4Visivel");
            }
        }

        /// <summary>
        /// True only when Valor4 is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaValor4PercentualVisivel
        {
            get => ColunaValor4Visivel && ExibeColunasPercentual;
        }

        Boolean _ColunaValor5Visivel = true;
        /// <summary>
        /// Set from PossuiValor5 in VisibilidadeColunas.
        /// </summary>
        public Boolean ColunaValor5Visivel
        {
            get
            {
                return _ColunaValor5Visivel;
            }
            set
            {
                if (_ColunaValor5Visivel == value)
                {
                    return;
                }

                _ColunaValor5Visivel = value;
                // Re-raises the dependent Valor5 percentage column.
                OnPropertyChanged("ColunaValor5PercentualVisivel");

                OnPropertyChanged("ColunaValor5Visivel");
            }
        }

        /// <summary>
        /// True only when Valor5 is visible and percentages are enabled.
        /// </summary>
        public Boolean ColunaValor5PercentualVisivel
        {
            get => ColunaValor5Visivel && ExibeColunasPercentual;
        }

        Boolean _ColunaPedidosVisivel = true;
        /// <summary>
        /// No derived property reads this flag, so its setter raises only its own name.
        /// </summary>
        public Boolean ColunaPedidosVisivel
        {
            get
            {
                return _ColunaPedidosVisivel;
            }
            set
            {
                if (_ColunaPedidosVisivel == value)
                {
                    return;
                }

                _ColunaPedidosVisivel = value;

                OnPropertyChanged("ColunaPedidosVisivel");
            }
        }

        /// <summary>
        /// Depends only on ExibeColunasPercentual, not on ColunaPedidosVisivel. Hiding the orders
        /// column therefore leaves its percentage visible while percentages are on.
        /// </summary>
        public Boolean ColunaPedidosPercentualVisivel
        {
            get => ExibeColunasPercentual;
        }

        Boolean _ColunaProdutoVisivel = true;
        /// <summary>
        /// Stays true unless set from outside. VisibilidadeColunas never changes it.
        /// </summary>
        public Boolean ColunaProdutoVisivel
        {
            get
            {
                return _ColunaProdutoVisivel;
            }
            set
            {
                if (_ColunaProdutoVisivel == value)
                {
                    return;
                }

                _ColunaProdutoVisivel = value;

                OnPropertyChanged("ColunaProdutoVisivel");
            }
        }

        // Coluna de margem Depende de haver mais de uma coluna que calcule essa margem
        public Boolean ColunaMargemVisivel
        {
            // Notified from both the value and the rentabilidade setters. For example, with value
            // on and rentabilidade off it is false.
            get => ColunaValorVisivel && ColunaRentabilidadeVisivel;
        }

        // Coluna de ticket médio precisa de ao menos a coluna de valor para ser calculada
        public Boolean ColunaTicketMedioVisivel
        {
            // Same result as ColunaValorVisivel, and notified from that setter.
            get => ColunaValorVisivel;
        }

        Boolean _ColunaDiasEntrePedidosVisivel = true;
        /// <summary>
        /// Stays visible by default. The header for this column always shows "-".
        /// </summary>
        public Boolean ColunaDiasEntrePedidosVisivel
        {
            get
            {
                return _ColunaDiasEntrePedidosVisivel;
            }
            set
            {
                if (_ColunaDiasEntrePedidosVisivel == value)
                {
                    return;
                }

                _ColunaDiasEntrePedidosVisivel = value;

                OnPropertyChanged("ColunaDiasEntrePedidosVisivel");
            }
        }

        // Coluna de valor por mês precisa de ao menos a coluna de valor para ser calculada
        public Boolean ColunaValorPorMesVisivel
        {
            // Same result as ColunaValorVisivel, and notified from that setter.
            get => ColunaValorVisivel;
        }

        // Coluna de valor última venda precisa de ao menos a coluna de valor para ser calculada
        public Boolean ColunaValorUltimaVendaVisivel
        {
            // Same result as ColunaValorVisivel, and notified from that setter.
            get => ColunaValorVisivel;
        }

        Boolean _ColunaRepresentantesVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never changes this flag, so it stays true unless set from outside.
        /// </summary>
        public Boolean ColunaRepresentantesVisivel
        {
            get
            {
                return _ColunaRepresentantesVisivel;
            }
            set
            {
                if (_ColunaRepresentantesVisivel == value)
                {
                    return;
                }

                _ColunaRepresentantesVisivel = value;

                OnPropertyChanged("ColunaRepresentantesVisivel");
            }
        }

        Boolean _ColunaCnpjVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never changes this flag, so it stays true unless set from outside.
        /// </summary>
        public Boolean ColunaCnpjVisivel
        {
            get
            {
                return _ColunaCnpjVisivel;
            }
            set
            {
                if (_ColunaCnpjVisivel == value)
                {
                    return;
                }

                _ColunaCnpjVisivel = value;

                OnPropertyChanged("ColunaCnpjVisivel");
            }
        }

        Boolean _ColunaCidadesVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never changes this flag, so it stays true unless set from outside.
        /// </summary>
        public Boolean ColunaCidadesVisivel
        {
            get
            {
                return _ColunaCidadesVisivel;
            }
            set
            {
                if (_ColunaCidadesVisivel == value)
                {
                    return;
                }

                _ColunaCidadesVisivel = value;

                OnPropertyChanged("ColunaCidadesVisivel");
            }
        }

        Boolean _ColunaEstadosVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never changes this flag, so it stays true unless set from outside.
        /// </summary>
        public Boolean ColunaEstadosVisivel
        {
            get
            {
                return _ColunaEstadosVisivel;
            }
            set
            {
                if (_ColunaEstadosVisivel == value)
                {
                    return;
                }

                _ColunaEstadosVisivel = value;

                OnPropertyChanged("ColunaEstadosVisivel");
            }
        }

        Boolean _ColunaTelefonesVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never changes this flag, so it stays true unless set from outside.
        /// </summary>
        public Boolean ColunaTelefonesVisivel
        {
            get
            {
                return _ColunaTelefonesVisivel;
            }
            set
            {
                if (_ColunaTelefonesVisivel == value)
                {
                    return;
                }

                _ColunaTelefonesVisivel = value;

                OnPropertyChanged("ColunaTelefonesVisivel");
            }
        }

        Boolean _ColunaEmailsVisivel = true;
        /// <summary>
        /// VisibilidadeColunas never changes this flag, so it stays true unless set from outside.
        /// </summary>
        public Boolean ColunaEmailsVisivel
        {
            get
            {
                return _ColunaEmailsVisivel;
            }
            set
            {
                if (_ColunaEmailsVisivel == value)
                {
                    return;
                }

                _ColunaEmailsVisivel = value;

                OnPropertyChanged("ColunaEmailsVisivel");
            }
        }

        Boolean _ColunaCampos1Visivel = true;
        /// <summary>
        /// Set by VisibilidadeColunas from TipoEstaAtivo(eTipo.ClienteCampo1), the same test
        /// FormataColunaCampoAdicional uses, so a visible column never has a null header.
        /// </summary>
        public Boolean ColunaCampos1Visivel
        {
            get
            {
                return _ColunaCampos1Visivel;
            }
            set
            {
                if (_ColunaCampos1Visivel == value)
                {
                    return;
                }

                _ColunaCampos1Visivel = value;

                OnPropertyChanged("ColunaCampos1Visivel");
            }
        }

        Boolean _ColunaCampos2Visivel = true;
        /// <summary>
        /// Set from TipoEstaAtivo(eTipo.ClienteCampo2).
        /// </summary>
        public Boolean ColunaCampos2Visivel
        {
            get
            {
                return _ColunaCampos2Visivel;
            }
            set
            {
                if (_ColunaCampos2Visivel == value)
                {
                    return;
                }

                _ColunaCampos2Visivel = value;

                OnPropertyChanged("ColunaCampos2Visivel");
            }
        }

        Boolean _ColunaCampos3Visivel = true;
        /// <summary>
        /// Set from TipoEstaAtivo(eTipo.ClienteCampo3).
        /// </summary>
        public Boolean ColunaCampos3Visivel
        {
            get
            {
                return _ColunaCampos3Visivel;
            }
            set
            {
                if (_ColunaCampos3Visivel == value)
                {
                    return;
                }

                _ColunaCampos3Visivel = value;

                OnPropertyChanged("ColunaCampos3Visivel");
            }
        }

        Boolean _ColunaCampos4Visivel = true;
        /// <summary>
        /// Set from TipoEstaAtivo(eTipo.ClienteCampo4).
        /// </summary>
        public Boolean ColunaCampos4Visivel
        {
            get
            {
                return _ColunaCampos4Visivel;
            }
            set
            {
                if (_ColunaCampos4Visivel == value)
                {
                    return;
                }

                _ColunaCampos4Visivel = value;

                OnPropertyChanged("ColunaCampos4Visivel");
            }
        }

        Boolean _ColunaCampos5Visivel = true;
        /// <summary>
        /// Set from TipoEstaAtivo(eTipo.ClienteCampo5).
        /// </summary>
        public Boolean ColunaCampos5Visivel
        {
            get
            {
                return _ColunaCampos5Visivel;
            }
            set
            {
                if (_ColunaCampos5Visivel == value)
                {
                    return;
                }

                _ColunaCampos5Visivel = value;

                OnPropertyChanged("ColunaCampos5Visivel");
            }
        }

        /// <summary>
        /// Defaults to false, so every percentage column starts hidden until this switch is turned
        /// on.
        /// </summary>
        Boolean _ExibeColunasPercentual;
        public Boolean ExibeColunasPercentual
        {
            get => _ExibeColunasPercentual;
            set
            {
                if (_ExibeColunasPercentual == value)
                {
                    return;
                }

                _ExibeColunasPercentual = value;
                // All twelve percentage properties read this switch, so every one is re-raised
                // here. A new percentage column must be added to this list as well.
                OnPropertyChanged("ColunaValorPercentualVisivel");
                OnPropertyChanged("ColunaRentabilidadePercentualVisivel");
                OnPropertyChanged("ColunaQuantidadePercentualVisivel");
                OnPropertyChanged("ColunaQuilosPercentualVisivel");
                OnPropertyChanged("ColunaLitrosPercentualVisivel");
                OnPropertyChanged("ColunaMetrosPercentualVisivel");
                OnPropertyChanged("ColunaValor1PercentualVisivel");
                OnPropertyChanged("ColunaValor2PercentualVisivel");
                OnPropertyChanged("ColunaValor3PercentualVisivel");
                OnPropertyChanged("ColunaValor4PercentualVisivel");
                OnPropertyChanged("ColunaValor5PercentualVisivel");
                OnPropertyChanged("ColunaPedidosPercentualVisivel");
                OnPropertyChanged("ExibeColunasPercentual");
            }
        }

        /// <summary>
        /// Module this report belongs to, returned as a fixed value.
        /// </summary>
        public eModulo TipoModulo { get => eModulo.DashboardVendas; }

        /// <summary>
        /// Display name, also written to the log when the control finishes loading.
        /// </summary>
        public string Nome { get => "Vendas por rede de clientes"; }

        eTipo _TipoFiltro = eTipo.ClienteFilial;
        /// <summary>
        /// Defaults to ClienteFilial, the same filter type dataGrid_SelectionChanged uses when it
        /// builds filters. The setter is private.
        /// </summary>
        public eTipo TipoFiltro
        {
            get
            {
                return _TipoFiltro;
            }
            private set
            {
                if (_TipoFiltro == value)
                {
                    return;
                }

                _TipoFiltro = value;
                OnPropertyChanged("TipoFiltro");
            }
        }

        /// <summary>
        /// Fixed as true: the report accepts text searches through Busca.
        /// </summary>
        public bool PermiteBusca => true;

        /// <summary>
        /// True while no load has finished (_repositorio is null) and when the last load returned
        /// rows. It is false only after a load that returned an empty list.
        /// </summary>
        public bool PossuiResultado => _repositorio == null || _repositorio.Any();

        Boolean _PainelVisivel;
        /// <summary>
        /// Bindable flag whose setter only notifies. PossuiPainel is fixed as false.
        /// </summary>
        public Boolean PainelVisivel
        {
            get
            {
                return _PainelVisivel;
            }
            set
            {
                if (_PainelVisivel == value)
                {
                    return;
                }

                _PainelVisivel = value;
                OnPropertyChanged("PainelVisivel");
            }
        }

        public bool PossuiPainel => false;

        /// <summary>
        /// InitializeComponent runs first so the named dataGrid exists before anything else touches
        /// it. The progress handler is attached before any load can report.
        /// </summary>
        public RelatorioVendasClienteFiliaisAgrupadas(Database database, bool permiteExportar)
        {
            InitializeComponent();
            
            _virtualDatabase = database;
            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            // Fixes the clipboard mode once, for the life of the control.
            Permissoes(permiteExportar);
        }

        /// <summary>
        /// Runs on the UI thread, through the context Progress captured, so it can set the bound
        /// Progresso property directly.
        /// </summary>
        private void _progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

        /// <summary>
        /// Rebuilds every header from RepositorioVisivel, using database flags to skip measures the
        /// data lacks. Busca and AtualizaAsync call it after each change of the visible rows.
        /// _repositorio and RepositorioVisivel must both be non-null.
        /// </summary>
        private void CarregaTotais()
        {
            List<RelatorioVendasClienteFiliaisAgrupadasList> repositorio = RepositorioVisivel;
            // Compares counts only. An empty search yields the full list and sets this true, and
            // then each percentage header shows exactly 1 instead of a float sum of row shares,
            // which can drift from 100% (three shares of 0.3333 sum to 0.9999).
            bool selecaoTodos = RepositorioVisivel.Count == _repositorio.Count;

            int totalRedes = repositorio.Count;
            // Example: one visible row gives "1 rede de cliente", and twelve give "12 redes de
            // clientes".
            string complRede = totalRedes == 1 ? "rede de cliente" : "redes de clientes";

            // Start at zero so the margin and ticket formulas below read 0 when the value or
            // rentabilidade flag is off.
            decimal totalValor = 0;
            decimal totalRentabilidade = 0;

            ColunaClientesHeader = new ColunaTotal("Rede de cliente", $"{totalRedes.FormatAsNumeric()} {complRede}");

            // Sums the Filiais count of each row, so two rows with 3 and 4 branches give "7
            // clientes".
            int totalFiliais = repositorio.Sum(x => x.Filiais);

            ColunaFiliaisHeader = new ColunaTotal("Clientes", $"{totalFiliais.FormatAsNumeric()} {(totalFiliais == 1 ? "cliente" : "clientes")}", eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

            if (_virtualDatabase.PossuiValor)
            {
                totalValor = repositorio.Sum(v => v.Valor);
                // Float sum of the rows' shares, used only when a filtered subset is visible.
                float totalValorPercentual = selecaoTodos ? 1 : repositorio.Sum(r => r.ValorPercentual);

                ColunaValorHeader = new ColunaTotal("Valor", totalValor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                ColunaValorPercentualHeader = new ColunaTotal("% Valor", totalValorPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiRentabilidade)
            {
                totalRentabilidade = repositorio.Sum(v => v.Rentabilidade);
                float totalRentabilidadePercentual = selecaoTodos ? 1 : repositorio.Sum(r => r.RentabilidadePercentual);

                ColunaRentabilidadeHeader = new ColunaTotal("Rentabilidade", totalRentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                ColunaRentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", totalRentabilidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Computed unconditionally as a double, with no capability flag.
            double totalQuantidade = repositorio.Sum(v => v.Quantidade);
            float totalQuantidadePercentual = selecaoTodos ? 1 : repositorio.Sum(r => r.QuantidadePercentual);
            ColunaQuantidadeHeader = new ColunaTotal("Quantidade", totalQuantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            ColunaQuantidadePercentualHeader = new ColunaTotal("% Quantidade", totalQuantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            // All five extra values are summed up front, even when their flags are off. Only the
            // flagged blocks below use them.
            decimal totalValor1 = repositorio.Sum(v => v.Valor1);
            decimal totalValor2 = repositorio.Sum(v => v.Valor2);
            decimal totalValor3 = repositorio.Sum(v => v.Valor3);
            decimal totalValor4 = repositorio.Sum(v => v.Valor4);
            decimal totalValor5 = repositorio.Sum(v => v.Valor5);

            if (_virtualDatabase.PossuiLitros)
            {
                double totalLitros = repositorio.Sum(v => v.Litros);
                string descricaoLitros = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);

                ColunaLitrosHeader = new ColunaTotal(descricaoLitros, totalLitros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                // Declared double to match the Litros share type, while the other shares are
                // float.
                double totalLitrosPercentual = selecaoTodos ? 1 : repositorio.Sum(r => r.LitrosPercentual);
                ColunaLitrosPercentualHeader = new ColunaTotal($"% {descricaoLitros}", totalLitrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiQuilos)
            {
                double totalQuilos = repositorio.Sum(v => v.Quilos);
                string descricaoQuilos = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);

                ColunaQuilosHeader = new ColunaTotal(descricaoQuilos, totalQuilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                float totalQuilosPercentual = selecaoTodos ? 1 : repositorio.Sum(r => r.QuilosPercentual);
                ColunaQuilosPercentualHeader = new ColunaTotal($"% {descricaoQuilos}", totalQuilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiMetros)
            {
                double totalMetros = repositorio.Sum(v => v.Metros);
                string descricaoMetros = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);

                ColunaMetrosHeader = new ColunaTotal(descricaoMetros, totalMetros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                float totalMetrosPercentual = selecaoTodos ? 1 : repositorio.Sum(r => r.MetrosPercentual);
                ColunaMetrosPercentualHeader = new ColunaTotal($"% {descricaoMetros}", totalMetrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor1)
            {
                string descricaoValor1 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);

                ColunaValor1Header = new ColunaTotal(descricaoValor1, totalValor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float totalValor1Percentual = selecaoTodos ? 1 : repositorio.Sum(x => x.Valor1Percentual);
                ColunaValor1PercentualHeader = new ColunaTotal("% " + descricaoValor1, totalValor1Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor2)
            {
                string descricaoValor2 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);

                ColunaValor2Header = new ColunaTotal(descricaoValor2, totalValor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float totalValor2Percentual = selecaoTodos ? 1 : repositorio.Sum(x => x.Valor2Percentual);
                ColunaValor2PercentualHeader = new ColunaTotal("% " + descricaoValor2, totalValor2Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor3)
            {
                string descricaoValor3 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);

                ColunaValor3Header = new ColunaTotal(descricaoValor3, totalValor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float totalValor3Percentual = selecaoTodos ? 1 : repositorio.Sum(x => x.Valor3Percentual);
                ColunaValor3PercentualHeader = new ColunaTotal("% " + descricaoValor3, totalValor3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor4)
            {
                string descricaoValor4 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);

                ColunaValor4Header = new ColunaTotal(descricaoValor4, totalValor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float totalValor4Percentual = selecaoTodos ? 1 : repositorio.Sum(x => x.Valor4Percentual);
                ColunaValor4PercentualHeader = new ColunaTotal("% " + descricaoValor4, totalValor4Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor5)
            {
                string descricaoValor5 = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);

                ColunaValor5Header = new ColunaTotal(descricaoValor5, totalValor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float totalValor5Percentual = selecaoTodos ? 1 : repositorio.Sum(x => x.Valor5Percentual);
                ColunaValor5PercentualHeader = new ColunaTotal("% " + descricaoValor5, totalValor5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            // Order total. It doubles as the divisor for the average ticket below, so a zero count
            // takes the guarded branch there.
            int totalTickets = repositorio.Sum(r => r.Pedidos);
            float totalTicketsPercentual = selecaoTodos ? 1 : repositorio.Sum(r => r.PedidosPercentual);
            ColunaPedidosHeader = new ColunaTotal("Pedidos", totalTickets.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            ColunaPedidosPercentualHeader = new ColunaTotal("% Pedidos", totalTicketsPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            if (_virtualDatabase.PossuiValor)
            {
                // Example: rentabilidade 250 over value 1000 gives 0.25 for the percentage
                // formatter. A zero value total gives 0 instead of a division by zero.
                decimal margemMedia = totalValor == 0 ? 0 : totalRentabilidade / totalValor;
                ColunaMargemHeader = new ColunaTotal("Margem", margemMedia.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);

                // Example: value 1000 over 40 orders gives 25. With no orders it gives 0.
                decimal ticketMedio = totalTickets == 0 ? 0 : totalValor / totalTickets;
                ColunaTicketMedioHeader = new ColunaTotal("Ticket médio", ticketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            // Shows the product count only for the unfiltered view, because rows carry no product
            // figure to sum.
            string totalProdutos = selecaoTodos ? _virtualDatabase.Produtos.Count().FormatAsNumeric() : "-";
            ColunaProdutoHeader = new ColunaTotal("Produtos", totalProdutos, eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            if (_virtualDatabase.PossuiValor)
            {
                decimal margemMedia = totalValor == 0 ? 0 : totalRentabilidade / totalValor;
                ColunaMargemHeader = new ColunaTotal("Margem", margemMedia.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);

                decimal ticketMedio = totalTickets == 0 ? 0 : totalValor / totalTickets;
                ColunaTicketMedioHeader = new ColunaTotal("Ticket médio", ticketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            // Pode ser calculado depois para todos os registros,
            // mas obriga a carregar todos os pedidos do banco
            ColunaDiasEntrePedidosHeader = new ColunaTotal("Compra a cada quantos dias", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            if (_virtualDatabase.PossuiValor)
            {
                // Passes the summed value and the Database's selected start and end dates to
                // CalculadoraKPI, which returns the monthly average.
                decimal valorMedioPorMes = CalculadoraKPI.ValorMedioPorMes(Convert.ToDecimal(totalValor), _virtualDatabase.DataInicialSelecionada, _virtualDatabase.DataFinalSelecionada);
                ColunaValorPorMesHeader = new ColunaTotal("Valor médio por mês", valorMedioPorMes.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            // Pode ser calculado depois para todos os registros,
            // mas obriga a carregar todos os pedidos do banco
            ColunaTempoDeVidaHeader = new ColunaTotal("Tempo de vida (em dias)", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            // Pode ser calculado depois para todos os registros,
            // mas obriga a carregar todos os pedidos do banco
            ColunaUltimaVendaHeader = new ColunaTotal("Última venda", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            if (_virtualDatabase.PossuiValor)
            {
                ColunaValorUltimaVendaHeader = new ColunaTotal("Valor da última venda", "-", eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            // Counted only when every row is visible. In a filtered view the count is 0 and the
            // header shows "-".
            int totalRepresentantes = selecaoTodos ? (_virtualDatabase.Representantes.Count()) : 0;
            // The plural flag is totalRepresentantes > 1, so a count of 0 takes the singular
            // description. The description is lowercased before it follows the number.
            ColunaRepresentantesHeader = new ColunaTotal("Representantes", selecaoTodos ? $"{totalRepresentantes.FormatAsNumeric()} {_virtualDatabase.DescricaoTipo(eTipo.Representante, totalRepresentantes > 1).ToLower()}" : "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            ColunaCnpjHeader = new ColunaTotal("CNPJ", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            ColunaCidadesHeader = new ColunaTotal("Cidades", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            ColunaEstadosHeader = new ColunaTotal("Estados", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            ColunaTelefonesHeader = new ColunaTotal("Telefones", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            ColunaEmailsHeader = new ColunaTotal("Emails", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);

            // Each call passes the field type and a selector for the matching row property. The
            // helper returns null for an inactive type.
            ColunaCampos1Header = FormataColunaCampoAdicional(eTipo.ClienteCampo1, vm => vm.Campos1);
            ColunaCampos2Header = FormataColunaCampoAdicional(eTipo.ClienteCampo2, vm => vm.Campos2);
            ColunaCampos3Header = FormataColunaCampoAdicional(eTipo.ClienteCampo3, vm => vm.Campos3);
            ColunaCampos4Header = FormataColunaCampoAdicional(eTipo.ClienteCampo4, vm => vm.Campos4);
            ColunaCampos5Header = FormataColunaCampoAdicional(eTipo.ClienteCampo5, vm => vm.Campos5);

            // Counts the distinct values of one field over the visible rows. Example: values "A",
            // "B", "A" give 2 and the plural description. A single distinct value gives the
            // singular. Null values count as one distinct value, and the count is written without
            // numeric formatting.
            ColunaTotal FormataColunaCampoAdicional(eTipo tipo, Func<RelatorioVendasClienteFiliaisAgrupadasList, string> getValorFromVM)
            {
                // An inactive field type gives a null header, and VisibilidadeColunas hides that
                // column through the same TipoEstaAtivo test.
                if (!_virtualDatabase.TipoEstaAtivo(tipo)) return null;

                int count = repositorio
                    .Select(getValorFromVM)
                    .Distinct()
                    .Count();

                string descricaoSingular = _virtualDatabase.DescricaoTipoSingular(tipo);
                string descricaoPlural = _virtualDatabase.DescricaoTipoPlural(tipo);
                return new ColunaTotal(descricaoSingular, $"{count} { (count == 1 ? descricaoSingular : descricaoPlural).ToLower() }", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            }
        }

        /// <summary>
        /// Copies the Database capability flags into the visibility properties. Each setter raises
        /// its dependent percentage, margin and KPI notifications, so the grid columns update
        /// together.
        /// </summary>
        private void VisibilidadeColunas()
        {
            ColunaValorVisivel = _virtualDatabase.PossuiValor;
            ColunaRentabilidadeVisivel = _virtualDatabase.PossuiRentabilidade;
            ColunaLitrosVisivel = _virtualDatabase.PossuiLitros;
            ColunaQuilosVisivel = _virtualDatabase.PossuiQuilos;
            ColunaMetrosVisivel = _virtualDatabase.PossuiMetros;
            ColunaValor1Visivel = _virtualDatabase.PossuiValor1;
            ColunaValor2Visivel = _virtualDatabase.PossuiValor2;
            ColunaValor3Visivel = _virtualDatabase.PossuiValor3;
            ColunaValor4Visivel = _virtualDatabase.PossuiValor4;
            ColunaValor5Visivel = _virtualDatabase.PossuiValor5;

            ColunaCampos1Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ClienteCampo1);
            ColunaCampos2Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ClienteCampo2);
            ColunaCampos3Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ClienteCampo3);
            ColunaCampos4Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ClienteCampo4);
            ColunaCampos5Visivel = _virtualDatabase.TipoEstaAtivo(eTipo.ClienteCampo5);
        }

        /// <summary>
        /// Loaded handler. Being async void, it catches and logs every exception itself, because
        /// nothing awaits it. The order is load data, then align columns, then reveal the grid. WPF
        /// can raise Loaded again when the control re-enters the visual tree, and each time it
        /// reloads.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                await AtualizaAsync();

                VisibilidadeColunas();

                DataGridVisivel = true;

                // Logs the report name once loading succeeds.
                Log.Information($"{Nome}");
            }
            catch (Exception ex)
            {
                // Logs the exception together with the report name and the control instance as
                // structured properties.
                Log.Error(ex, "Erro ao carregar {Nome}, @{Modulo}", Nome, this);
            }
        }

        /// <summary>
        /// Allows clipboard copying with headers only when export is permitted.
        /// DataGridClipboardCopyMode.None turns copying from the grid off.
        /// </summary>
        private void Permissoes(bool permiteExportar)
        {
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
        }

        /// <summary>
        /// Turns the grid selection into filters. It takes the selected rows' IDs, finds the
        /// clients with those IDs, collects their non-null CNPJ roots, and then joins every client
        /// on those roots. Example: selecting row ID 7 whose client has root R, shared by clients
        /// 7, 12 and 15, yields three ClienteFilial filters. A root collected twice yields each of
        /// its clients twice.
        /// </summary>
        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Ignores events whose sender is not a DataGrid.
            if (!(sender is DataGrid dataGrid)) return;

            int[] clienteIDSelecionados = dataGrid.SelectedItems
                .Cast<RelatorioVendasClienteFiliaisAgrupadasList>()
                .Select(cliente => cliente.ID)
                .ToArray();

            // Matches each row ID against Clientes by ID. Clients without a CNPJ root are dropped
            // here, so they produce no filter even when their row is selected.
            string[] raizesCnpjClientesSelecionados = _virtualDatabase.Clientes
                .Where(c => c.CnpjInicio != null && clienteIDSelecionados.Contains(c.ID))
                .Select(x => x.CnpjInicio)
                .ToArray();

            // The Join expands each root to every client that carries it, so the filter covers the
            // whole group and not just the selected client.
            List<Filtro> filtrosSelecionados = _virtualDatabase.Clientes
                .Join(raizesCnpjClientesSelecionados, 
                    cliente => cliente.CnpjInicio, 
                    cnpj => cnpj, 
                    (cliente, cnpj) => new
                    {
                        cliente.ID,
                        cliente.Nome
                    })
                .Select(cliente => new Filtro(eTipo.ClienteFilial, cliente.ID, cliente.Nome))
                .ToList();

            // Fires even for an empty selection, which sends an empty filter list.
            FiltrosSelecionadosAlterados(this, new FiltrosSelecionadosRelatorioEventArgs(filtrosSelecionados));
        }

        /// <summary>
        /// Filters the full list with the Busca extension, rebuilds the totals, and then drives the
        /// selection. A non-empty term selects every match, which fires dataGrid_SelectionChanged
        /// with their filters. A blank term clears the selection and so sends an empty filter list.
        /// </summary>
        public void Busca(string termo)
        {
            // Always filters from _repositorio, so each search starts from the full list and not
            // from the previous result.
            RepositorioVisivel = _repositorio.Busca(termo).ToList();
            CarregaTotais();

            if (!string.IsNullOrWhiteSpace(termo))
            {
                dataGrid.SelectAll();
            }
            else
            {
                dataGrid.UnselectAll();                
            }
        }

        /// <summary>
        /// Builds the CSV text from the grid through an extension, so the export follows the grid's
        /// columns and rows.
        /// </summary>
        public string GetCSVContent()
        {
            return dataGrid.GetCSVFromObject();
        }

        /// <summary>
        /// Resets progress, builds the full list on a worker thread, shows a copy of it, and
        /// rebuilds the totals before raising DadosAtualizados. If Lista throws, the exception
        /// reaches the caller before Carregando is reset.
        /// </summary>
        public async Task AtualizaAsync()
        {
            Progresso = 0;
            Carregando = true;
            // Only the list building runs on the thread pool. Code after the await resumes on the
            // captured UI context, so the bound properties are set from the UI thread.
            await Task.Run(() => _repositorio = RelatorioVendasClienteFiliaisAgrupadasList.Lista(_virtualDatabase, _progresso).ToList());
            // ToList makes a separate list, so RepositorioVisivel never shares its instance with
            // _repositorio. A later search assigns a new list and leaves the full list untouched.
            RepositorioVisivel = _repositorio.ToList();

            CarregaTotais();

            Carregando = false;
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Copies the grid contents through an extension method. How much is copied depends on that
        /// helper and the grid's clipboard mode.
        /// </summary>
        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGrid.Copiar();
        }

        /// <summary>
        /// Writes the visible rows to an Excel file at the given path. The grid converts the rows
        /// into a DataTable, which is disposed once the asynchronous save completes.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
        {
            // Throws ArgumentException with the parameter name "dataGrid" when the grid is null.
            if (this.dataGrid == null)
            {
                throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));
            }

            using (var table = this.dataGrid.ToDataTable(RepositorioVisivel))
            {
                await ExcelHelpers.SaveExcelFileAsync(table, caminho);
            }
        }

        /// <summary>
        /// Raises PropertyChanged with the given name. The null-conditional call does nothing when
        /// no handler is attached.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
