/*
 * Shows the customer ABC-curve report as a WPF user control that serves as its own binding source.
 * On load, AtualizaAsync gets each customer's classification from CurvaABCService and builds the
 * full row list on a worker thread, while a Progress object created on the UI thread feeds
 * Progresso. CarregaRelatorioAsync then copies the rows flagged visible into RepositorioVisivel,
 * rebuilds the column totals held in the ColunaTotal header properties, and bolds the font of the
 * column that drives the ranking. Busca sets each row's Visivel flag from a search term and reruns
 * that same step. Grid selection is turned into customer filters for the host through
 * FiltrosSelecionadosAlterados. Which columns show depends on the data flags of the attached
 * Database and on ExibirPercentuais.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Clientes.CurvaABC.Visualizacoes
{
    /// <summary>
    /// Interaction logic for RelatorioCurvaABCCliente.xaml
    /// </summary>
    public partial class RelatorioCurvaABCCliente : UserControl, IRelatorioCurvaABC, INotifyPropertyChanged
    {
        #region enevtos

        /// <summary>
        /// Raised at the end of AtualizaAsync, once the rows, the visible list and the totals have
        /// all been rebuilt.
        /// </summary>
        public event EventHandler? DadosAtualizados;
        /// <summary>
        /// Raised from the grid's SelectionChanged handler with one Cliente filter per selected
        /// row. This includes the SelectAll that Busca performs after a non-blank search.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
        /// <summary>
        /// Raised through OnPropertyChanged. Because the constructor makes the control its own
        /// DataContext, the XAML bindings listen to this event.
        /// </summary>
        public new event PropertyChangedEventHandler? PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

        #endregion

        #region campos

        /// <summary>
        /// Full row list from the last refresh. It stays null until AtualizaAsync first assigns it,
        /// and both Busca and PossuiResultado treat null as "not loaded yet". Each row's Visivel
        /// flag records whether it matches the current search.
        /// </summary>
        private List<RelatorioCurvaABCClienteList> _repositorio;
        /// <summary>
        /// Progress&lt;T&gt; captures the SynchronizationContext that is current when it is
        /// constructed. Creating it in the constructor therefore makes ProgressChanged run on the
        /// dispatcher, even though the reports come from the Task.Run in AtualizaAsync.
        /// </summary>
        private readonly Progress<double> _progresso; // Progress tem que ser do UI Thread

        /// <summary>
        /// Backing value for Progresso. It is written only by the progress handler and by the reset
        /// to 0 at the start of each refresh.
        /// </summary>
        private double _progressoAtual;
        private bool _carregando;
        /// <summary>
        /// Holds only the rows of _repositorio whose Visivel flag is set. CarregaRelatorioAsync
        /// replaces it with a new list each time, and SaveExcelFile exports from it.
        /// </summary>
        private List<RelatorioCurvaABCClienteList> _repositorioVisivel;
        private bool _dataGridVisivel;
        private bool _exibirPercentuais;
        private Database _virtualDatabase;
        /// <summary>
        /// Passed unchanged to CurvaABCService.GetClienteClassificacao on each refresh; nothing
        /// else here reads them.
        /// </summary>
        private int _classeA;
        private int _classeB;
        private int _classeC;
        /// <summary>
        /// Each header holds a column caption plus the total shown for it. CarregaTotais rebuilds
        /// them on every reload. A header whose data flag is off is not reassigned, so it keeps its
        /// earlier value, which is null before the first load.
        /// </summary>
        private ColunaTotal _posicaoHeader;
        private ColunaTotal _classificacaoHeader;
        private ColunaTotal _clienteHeader;
        private ColunaTotal _valorHeader;
        private ColunaTotal _valorPercentualHeader;
        private ColunaTotal _rentabilidadeHeader;
        private ColunaTotal _rentabilidadePercentualHeader;
        private ColunaTotal _quantidadeHeader;
        private ColunaTotal _quantidadePercentualHeader;
        private ColunaTotal _quilosHeader;
        private ColunaTotal _quilosPercentualHeader;
        private ColunaTotal _litrosHeader;
        private ColunaTotal _litrosPercentualHeader;
        private ColunaTotal _metrosHeader;
        private ColunaTotal _metrosPercentualHeader;
        private ColunaTotal _valor1Header;
        private ColunaTotal _valor1PercentualHeader;
        private ColunaTotal _valor2Header;
        private ColunaTotal _valor2PercentualHeader;
        private ColunaTotal _valor3Header;
        private ColunaTotal _valor3PercentualHeader;
        private ColunaTotal _valor4Header;
        private ColunaTotal _valor4PercentualHeader;
        private ColunaTotal _valor5Header;
        private ColunaTotal _valor5PercentualHeader;
        private ColunaTotal _pedidosHeader;
        private ColunaTotal _pedidosPercentualHeader;
        private ColunaTotal _margemHeader;
        private ColunaTotal _ticketMedioHeader;
        private ColunaTotal _diasEntrePedidosHeader;
        private ColunaTotal _valorPorMesHeader;
        private ColunaTotal _tempoDeVidaHeader;
        private ColunaTotal _ultimaVendaHeader;
        private ColunaTotal _valorUltimaVendaHeader;
        private ColunaTotal _representantesHeader;
        private ColunaTotal _cnpjHeader;
        private ColunaTotal _enderecoHeader;
        private ColunaTotal _cidadeHeader;
        private ColunaTotal _estadoHeader;
        private ColunaTotal _cepHeader;
        private ColunaTotal _telefoneHeader;
        private ColunaTotal _emailHeader;
        private ColunaTotal _observacoesHeader;
        /// <summary>
        /// Font per measure column. DestacaColunaPrincipal sets the column matching ClassificarPor
        /// to the "Bold" resource and every other one to "Regular".
        /// </summary>
        private FontFamily _valorFonte;
        private FontFamily _rentabilidadeFonte;
        private FontFamily _quantidadeFonte;
        private FontFamily _quilosFonte;
        private FontFamily _litrosFonte;
        private FontFamily _metrosFonte;
        private FontFamily _valor1Fonte;
        private FontFamily _valor2Fonte;
        private FontFamily _valor3Fonte;
        private FontFamily _valor4Fonte;
        private FontFamily _valor5Fonte;
        /// <summary>
        /// Stored and notified only; PossuiPainel is fixed at false for this report.
        /// </summary>
        private bool _painelVisivel;
        /// <summary>
        /// Measure used to rank customers. It is passed to the classification service and also
        /// picks which column DestacaColunaPrincipal bolds.
        /// </summary>
        private eTipoSelecao _classificarPor;

        #endregion

        #region propriedades

        public string Nome => "Relatório de Curva ABC de cliente";

        public Cyreren.Services.Model.eTipo TipoFiltro => Cyreren.Services.Model.eTipo.Cliente;

        public bool PermiteBusca => true;

        /// <summary>
        /// True before the first load, because the list is still null. After a load it is true only
        /// if at least one row came back. A search that hides every row still counts as a result,
        /// since this checks _repositorio rather than the visible list.
        /// </summary>
        public bool PossuiResultado => _repositorio == null || _repositorio.Any();

        public double Progresso
        {
            get => _progressoAtual;
            set
            {
                // Returning early on an equal value avoids raising PropertyChanged, and so
                // refreshing bindings, when nothing changed. The other setters follow the same
                // pattern.
                if (_progressoAtual == value) return;
                _progressoAtual = value;
                OnPropertyChanged();
            }
        }

        public bool Carregando
        {
            get => _carregando;
            private set
            {
                if (_carregando == value) return;
                _carregando = value;
                OnPropertyChanged();
            }
        }

        public List<RelatorioCurvaABCClienteList> RepositorioVisivel
        {
            get { return _repositorioVisivel; }
            private set
            {
                // object.Equals compares lists by reference. Every new list built by
                // CarregaRelatorioAsync therefore raises the notification, even when it holds the
                // same rows.
                if (object.Equals(_repositorioVisivel, value))
                {
                    return;
                }

                _repositorioVisivel = value;
                OnPropertyChanged();
            }
        }

        public bool DataGridVisivel
        {
            get => _dataGridVisivel;
            set
            {
                if (_dataGridVisivel == value) return;
                _dataGridVisivel = value;
                OnPropertyChanged();
            }
        }

        public bool ExibirPercentuais
        {
            get => _exibirPercentuais;
            set
            {
                if (_exibirPercentuais == value) return;
                _exibirPercentuais = value;

                // The *PercentualVisivel properties are computed and have no setters. Bindings
                // only see the new state because each dependent name is raised here by hand, so
                // any new percentage column must be added to this list.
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
                OnPropertyChanged(nameof(PedidosPercentualVisivel));

                // With no argument, CallerMemberName fills in "ExibirPercentuais".
                OnPropertyChanged();
            }
        }

        public Database VirtualDatabase
        {
            get => _virtualDatabase;
            set
            {
                if (object.Equals(_virtualDatabase, value))
                {
                    return;
                }

                _virtualDatabase = value;

                // Every visibility getter below that reads VirtualDatabase is announced here.
                // QuantidadePercentualVisivel and PedidosPercentualVisivel are left out because
                // they depend only on ExibirPercentuais.
                OnPropertyChanged(nameof(ValorVisivel));
                OnPropertyChanged(nameof(ValorPercentualVisivel));
                OnPropertyChanged(nameof(RentabilidadeVisivel));
                OnPropertyChanged(nameof(RentabilidadePercentualVisivel));
                OnPropertyChanged(nameof(QuilosVisivel));
                OnPropertyChanged(nameof(QuilosPercentualVisivel));
                OnPropertyChanged(nameof(LitrosVisivel));
                OnPropertyChanged(nameof(LitrosPercentualVisivel));
                OnPropertyChanged(nameof(MetrosVisivel));
                OnPropertyChanged(nameof(MetrosPercentualVisivel));
                OnPropertyChanged(nameof(Valor1Visivel));
                OnPropertyChanged(nameof(Valor1PercentualVisivel));
                OnPropertyChanged(nameof(Valor2Visivel));
                OnPropertyChanged(nameof(Valor2PercentualVisivel));
                OnPropertyChanged(nameof(Valor3Visivel));
                OnPropertyChanged(nameof(Valor3PercentualVisivel));
                OnPropertyChanged(nameof(Valor4Visivel));
                OnPropertyChanged(nameof(Valor4PercentualVisivel));
                OnPropertyChanged(nameof(Valor5Visivel));
                OnPropertyChanged(nameof(Valor5PercentualVisivel));
                OnPropertyChanged(nameof(MargemVisivel));
                OnPropertyChanged(nameof(TicketMedioVisivel));
                OnPropertyChanged(nameof(ValorPorMesVisivel));
                OnPropertyChanged(nameof(ValorUltimaVendaVisivel));

                OnPropertyChanged();
            }
        }

        /// <summary>
        /// The class setters only notify and do not reload. New values take effect on the next
        /// AtualizaAsync.
        /// </summary>
        public int ClasseA
        {
            get { return _classeA; }
            set
            {
                if (_classeA == value) return;
                _classeA = value;
                OnPropertyChanged();
            }
        }

        public int ClasseB
        {
            get { return _classeB; }
            set
            {
                if (_classeB == value) return;
                _classeB = value;
                OnPropertyChanged();
            }
        }

        public int ClasseC
        {
            get { return _classeC; }
            set
            {
                if (_classeC == value) return;
                _classeC = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Each header setter notifies only when Equals reports a difference. Whether two
        /// ColunaTotal instances compare equal depends on that type's own Equals.
        /// </summary>
        public ColunaTotal PosicaoHeader
        {
            get { return _posicaoHeader; }
            set
            {
                if (Equals(_posicaoHeader, value)) return;
                _posicaoHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ClassificacaoHeader
        {
            get { return _classificacaoHeader; }
            set
            {
                if (Equals(_classificacaoHeader, value)) return;
                _classificacaoHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ClienteHeader
        {
            get { return _clienteHeader; }
            set
            {
                if (Equals(_clienteHeader, value)) return;
                _clienteHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ValorHeader
        {
            get { return _valorHeader; }
            set
            {
                if (Equals(_valorHeader, value)) return;
                _valorHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ValorPercentualHeader
        {
            get { return _valorPercentualHeader; }
            set
            {
                if (Equals(_valorPercentualHeader, value)) return;
                _valorPercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal RentabilidadeHeader
        {
            get { return _rentabilidadeHeader; }
            set
            {
                if (Equals(_rentabilidadeHeader, value)) return;
                _rentabilidadeHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal RentabilidadePercentualHeader
        {
            get { return _rentabilidadePercentualHeader; }
            set
            {
                if (Equals(_rentabilidadePercentualHeader, value)) return;
                _rentabilidadePercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal QuantidadeHeader
        {
            get { return _quantidadeHeader; }
            set
            {
                if (Equals(_quantidadeHeader, value)) return;
                _quantidadeHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal QuantidadePercentualHeader
        {
            get { return _quantidadePercentualHeader; }
            set
            {
                if (Equals(_quantidadePercentualHeader, value)) return;
                _quantidadePercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal QuilosHeader
        {
            get { return _quilosHeader; }
            set
            {
                if (Equals(_quilosHeader, value)) return;
                _quilosHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal QuilosPercentualHeader
        {
            get { return _quilosPercentualHeader; }
            set
            {
                if (Equals(_quilosPercentualHeader, value)) return;
                _quilosPercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal LitrosHeader
        {
            get { return _litrosHeader; }
            set
            {
                if (Equals(_litrosHeader, value)) return;
                _litrosHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal LitrosPercentualHeader
        {
            get { return _litrosPercentualHeader; }
            set
            {
                if (Equals(_litrosPercentualHeader, value)) return;
                _litrosPercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal MetrosHeader
        {
            get { return _metrosHeader; }
            set
            {
                if (Equals(_metrosHeader, value)) return;
                _metrosHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal MetrosPercentualHeader
        {
            get { return _metrosPercentualHeader; }
            set
            {
                if (Equals(_metrosPercentualHeader, value)) return;
                _metrosPercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor1Header
        {
            get { return _valor1Header; }
            set
            {
                if (Equals(_valor1Header, value)) return;
                _valor1Header = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor1PercentualHeader
        {
            get { return _valor1PercentualHeader; }
            set
            {
                if (Equals(_valor1PercentualHeader, value)) return;
                _valor1PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor2Header
        {
            get { return _valor2Header; }
            set
            {
                if (Equals(_valor2Header, value)) return;
                _valor2Header = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor2PercentualHeader
        {
            get { return _valor2PercentualHeader; }
            set
            {
                if (Equals(_valor2PercentualHeader, value)) return;
                _valor2PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor3Header
        {
            get { return _valor3Header; }
            set
            {
                if (Equals(_valor3Header, value)) return;
                _valor3Header = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor3PercentualHeader
        {
            get { return _valor3PercentualHeader; }
            set
            {
                if (Equals(_valor3PercentualHeader, value)) return;
                _valor3PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor4Header
        {
            get { return _valor4Header; }
            set
            {
                if (Equals(_valor4Header, value)) return;
                _valor4Header = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor4PercentualHeader
        {
            get { return _valor4PercentualHeader; }
            set
            {
                if (Equals(_valor4PercentualHeader, value)) return;
                _valor4PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor5Header
        {
            get { return _valor5Header; }
            set
            {
                if (Equals(_valor5Header, value)) return;
                _valor5Header = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal Valor5PercentualHeader
        {
            get { return _valor5PercentualHeader; }
            set
            {
                if (Equals(_valor5PercentualHeader, value)) return;
                _valor5PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal PedidosHeader
        {
            get { return _pedidosHeader; }
            set
            {
                if (Equals(_pedidosHeader, value)) return;
                _pedidosHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal PedidosPercentualHeader
        {
            get { return _pedidosPercentualHeader; }
            set
            {
                if (Equals(_pedidosPercentualHeader, value)) return;
                _pedidosPercentualHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal MargemHeader
        {
            get { return _margemHeader; }
            set
            {
                if (Equals(_margemHeader, value)) return;
                _margemHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal TicketMedioHeader
        {
            get { return _ticketMedioHeader; }
            set
            {
                if (Equals(_ticketMedioHeader, value)) return;
                _ticketMedioHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal DiasEntrePedidosHeader
        {
            get { return _diasEntrePedidosHeader; }
            set
            {
                if (Equals(_diasEntrePedidosHeader, value)) return;
                _diasEntrePedidosHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ValorPorMesHeader
        {
            get { return _valorPorMesHeader; }
            set
            {
                if (Equals(_valorPorMesHeader, value)) return;
                _valorPorMesHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal TempoDeVidaHeader
        {
            get { return _tempoDeVidaHeader; }
            set
            {
                if (Equals(_tempoDeVidaHeader, value)) return;
                _tempoDeVidaHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal UltimaVendaHeader
        {
            get { return _ultimaVendaHeader; }
            set
            {
                if (Equals(_ultimaVendaHeader, value)) return;
                _ultimaVendaHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ValorUltimaVendaHeader
        {
            get { return _valorUltimaVendaHeader; }
            set
            {
                if (Equals(_valorUltimaVendaHeader, value)) return;
                _valorUltimaVendaHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal RepresentantesHeader
        {
            get { return _representantesHeader; }
            set
            {
                if (Equals(_representantesHeader, value)) return;
                _representantesHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal CNPJHeader
        {
            get { return _cnpjHeader; }
            set
            {
                if (Equals(_cnpjHeader, value)) return;
                _cnpjHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal EnderecoHeader
        {
            get { return _enderecoHeader; }
            set
            {
                if (Equals(_enderecoHeader, value)) return;
                _enderecoHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal CidadeHeader
        {
            get { return _cidadeHeader; }
            set
            {
                if (Equals(_cidadeHeader, value)) return;
                _cidadeHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal EstadoHeader
        {
            get { return _estadoHeader; }
            set
            {
                if (Equals(_estadoHeader, value)) return;
                _estadoHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal CEPHeader
        {
            get { return _cepHeader; }
            set
            {
                if (Equals(_cepHeader, value)) return;
                _cepHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal TelefoneHeader
        {
            get { return _telefoneHeader; }
            set
            {
                if (Equals(_telefoneHeader, value)) return;
                _telefoneHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal EmailHeader
        {
            get { return _emailHeader; }
            set
            {
                if (Equals(_emailHeader, value)) return;
                _emailHeader = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ObservacoesHeader
        {
            get { return _observacoesHeader; }
            set
            {
                if (Equals(_observacoesHeader, value)) return;
                _observacoesHeader = value;
                OnPropertyChanged();
            }
        }

        // Colunas
        public bool ValorVisivel => VirtualDatabase?.PossuiValor ?? false;

        /// <summary>
        /// A percentage column needs both the ExibirPercentuais switch and the matching data flag.
        /// With no database attached, every such column is hidden.
        /// </summary>
        public bool ValorPercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor ?? false);

        public bool RentabilidadeVisivel => VirtualDatabase?.PossuiRentabilidade ?? false;

        public bool RentabilidadePercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiRentabilidade ?? false);

        /// <summary>
        /// CarregaTotais sums quantity and orders for every database, so these two percentage
        /// columns depend on the switch alone.
        /// </summary>
        public bool QuantidadePercentualVisivel => ExibirPercentuais;

        public bool QuilosVisivel => VirtualDatabase?.PossuiQuilos ?? false;

        public bool QuilosPercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiQuilos ?? false);

        public bool LitrosVisivel => VirtualDatabase?.PossuiLitros ?? false;

        public bool LitrosPercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiLitros ?? false);

        public bool MetrosVisivel => VirtualDatabase?.PossuiMetros ?? false;

        public bool MetrosPercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiMetros ?? false);

        public bool Valor1Visivel => VirtualDatabase?.PossuiValor1 ?? false;

        public bool Valor1PercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor1 ?? false);

        public bool Valor2Visivel => VirtualDatabase?.PossuiValor2 ?? false;

        public bool Valor2PercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor2 ?? false);

        public bool Valor3Visivel => VirtualDatabase?.PossuiValor3 ?? false;

        public bool Valor3PercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor3 ?? false);

        public bool Valor4Visivel => VirtualDatabase?.PossuiValor4 ?? false;

        public bool Valor4PercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor4 ?? false);

        public bool Valor5Visivel => VirtualDatabase?.PossuiValor5 ?? false;

        public bool Valor5PercentualVisivel => ExibirPercentuais && (VirtualDatabase?.PossuiValor5 ?? false);

        public bool PedidosPercentualVisivel => ExibirPercentuais;

        /// <summary>
        /// The null-conditional access yields bool?, so comparing with true treats a missing
        /// database as hidden. Margin needs both value and profitability, which is the same
        /// condition CarregaTotais uses before building MargemHeader.
        /// </summary>
        public bool MargemVisivel => VirtualDatabase?.PossuiValor == true && VirtualDatabase?.PossuiRentabilidade == true;

        /// <summary>
        /// Ticket, monthly average and last-sale value are all derived from value data. They share
        /// the PossuiValor flag that guards their headers in CarregaTotais.
        /// </summary>
        public bool TicketMedioVisivel => VirtualDatabase?.PossuiValor ?? false;

        public bool ValorPorMesVisivel => VirtualDatabase?.PossuiValor ?? false;

        public bool ValorUltimaVendaVisivel => VirtualDatabase?.PossuiValor ?? false;

        // Destaques
        public FontFamily ValorFonte
        {
            get { return _valorFonte; }
            set
            {
                if (Equals(_valorFonte, value)) return;
                _valorFonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily RentabilidadeFonte
        {
            get { return _rentabilidadeFonte; }
            set
            {
                if (Equals(_rentabilidadeFonte, value)) return;
                _rentabilidadeFonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily QuantidadeFonte
        {
            get { return _quantidadeFonte; }
            set
            {
                if (Equals(_quantidadeFonte, value)) return;
                _quantidadeFonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily QuilosFonte
        {
            get { return _quilosFonte; }
            set
            {
                if (Equals(_quilosFonte, value)) return;
                _quilosFonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily LitrosFonte
        {
            get { return _litrosFonte; }
            set
            {
                if (Equals(_litrosFonte, value)) return;
                _litrosFonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily MetrosFonte
        {
            get { return _metrosFonte; }
            set
            {
                if (Equals(_metrosFonte, value)) return;
                _metrosFonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily Valor1Fonte
        {
            get { return _valor1Fonte; }
            set
            {
                if (Equals(_valor1Fonte, value)) return;
                _valor1Fonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily Valor2Fonte
        {
            get { return _valor2Fonte; }
            set
            {
                if (Equals(_valor2Fonte, value)) return;
                _valor2Fonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily Valor3Fonte
        {
            get { return _valor3Fonte; }
            set
            {
                if (Equals(_valor3Fonte, value)) return;
                _valor3Fonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily Valor4Fonte
        {
            get { return _valor4Fonte; }
            set
            {
                if (Equals(_valor4Fonte, value)) return;
                _valor4Fonte = value;
                OnPropertyChanged();
            }
        }

        public FontFamily Valor5Fonte
        {
            get { return _valor5Fonte; }
            set
            {
                if (Equals(_valor5Fonte, value)) return;
                _valor5Fonte = value;
                OnPropertyChanged();
            }
        }

        public bool PainelVisivel
        {
            get => _painelVisivel; set
            {
                if (_painelVisivel == value) return;
                _painelVisivel = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Fixed at false for this report.
        /// </summary>
        public bool PossuiPainel => false;

        public eTipoSelecao ClassificarPor
        {
            get => _classificarPor;
            set
            {
                if (_classificarPor == value) return;
                // Changing the ranking only notifies here. The bold column follows on the next
                // CarregaRelatorioAsync, and the ranking itself on the next AtualizaAsync.
                _classificarPor = value;

                OnPropertyChanged();
            }
        }

        #endregion

        #region construtores

        /// <summary>
        /// Receives the database and display options up front. permiteExportar is used only to
        /// decide the grid's clipboard mode and is not stored.
        /// </summary>
        public RelatorioCurvaABCCliente(Database virtualDatabase,
                                        bool exibirPercentuais,
                                        bool permiteExportar,
                                        eTipoSelecao classificarPor,
                                        int classeA, int classeB, int classeC)
        {
            // Setting DataContext to the control before InitializeComponent means the bindings
            // created from XAML resolve against these properties from the start.
            DataContext = this;

            InitializeComponent();

            // Assigned through the setters, so the column visibility and percentage properties
            // raise their notifications.
            VirtualDatabase = virtualDatabase;

            ExibirPercentuais = exibirPercentuais;
            ClassificarPor = classificarPor;
            ClasseA = classeA;
            ClasseB = classeB;
            ClasseC = classeC;

            // The field is readonly and can only be assigned in the constructor. The handler
            // copies each reported value into Progresso.
            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            // With ClipboardCopyMode set to None, the grid's built-in copy command produces
            // nothing.
            if (!permiteExportar)
            {
                dataGridClientes.ClipboardCopyMode = DataGridClipboardCopyMode.None;
            }
        }

        #endregion

        #region eventos

        /// <summary>
        /// Each Report call from the list builder is posted to the captured UI context. This
        /// handler therefore runs on the UI thread, possibly after the background work has already
        /// returned.
        /// </summary>
        private void _progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

        #endregion

        #region metodos

        /// <summary>
        /// CallerMemberName supplies the calling property's name when no name is passed. The
        /// dependent-property setters pass explicit names through nameof.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Requires _repositorio to be non-null; its two callers are AtualizaAsync after building
        /// it and Busca after its null check. The filter runs on the thread pool. Execution then
        /// resumes on the UI context, where the totals and fonts are set through notifying
        /// properties.
        /// </summary>
        private async Task CarregaRelatorioAsync()
        {
            RepositorioVisivel = await Task.Run(() => _repositorio.Where(r => r.Visivel).ToList());

            // filtrado is true whenever some rows are hidden. For example, 3 visible rows out of
            // 10 gives 3 != 10, so the totals switch to summed percentages and the representative
            // count shows "-".
            CarregaTotais(RepositorioVisivel, RepositorioVisivel.Count != _repositorio.Count);

            DestacaColunaPrincipal();
        }

        /// <summary>
        /// At most one of the eleven measure columns is bolded. A ClassificarPor value not listed
        /// here leaves all of them regular.
        /// </summary>
        private void DestacaColunaPrincipal()
        {
            ValorFonte = GetFontFamily(ClassificarPor == eTipoSelecao.Valor);
            RentabilidadeFonte = GetFontFamily(ClassificarPor == eTipoSelecao.Rentabilidade);
            QuantidadeFonte = GetFontFamily(ClassificarPor == eTipoSelecao.Quantidade);
            LitrosFonte = GetFontFamily(ClassificarPor == eTipoSelecao.Litros);
            QuilosFonte = GetFontFamily(ClassificarPor == eTipoSelecao.Quilos);
            MetrosFonte = GetFontFamily(ClassificarPor == eTipoSelecao.Metros);
            Valor1Fonte = GetFontFamily(ClassificarPor == eTipoSelecao.ValorAdicional1);
            Valor2Fonte = GetFontFamily(ClassificarPor == eTipoSelecao.ValorAdicional2);
            Valor3Fonte = GetFontFamily(ClassificarPor == eTipoSelecao.ValorAdicional3);
            Valor4Fonte = GetFontFamily(ClassificarPor == eTipoSelecao.ValorAdicional4);
            Valor5Fonte = GetFontFamily(ClassificarPor == eTipoSelecao.ValorAdicional5);
        }

        /// <summary>
        /// FindResource searches this element, its ancestors and then the application resources.
        /// WPF throws if neither "Bold" nor "Regular" can be found.
        /// </summary>
        private FontFamily GetFontFamily(bool bold)
        {
            return bold ? (FontFamily)FindResource("Bold") : (FontFamily)FindResource("Regular");
        }

        /// <summary>
        /// Builds every header total from the rows passed in, which are the visible ones. Sums for
        /// measures the database lacks are skipped, and their headers are left as they were.
        /// Columns without a meaningful total get "-".
        /// </summary>
        private void CarregaTotais(List<RelatorioCurvaABCClienteList> repositorioVisivel, bool filtrado)
        {
            // Each measure sum is guarded by its data flag, so an absent measure totals 0.
            // Quantity and orders are always summed.
            decimal valor = VirtualDatabase.PossuiValor ? repositorioVisivel.Sum(r => r.ValorTotal) : 0;
            decimal rentabilidade = VirtualDatabase.PossuiRentabilidade ? repositorioVisivel.Sum(r => r.RentabilidadeTotal) : 0;
            double quantidade = repositorioVisivel.Sum(r => r.QuantidadeTotal);

            double quilos = VirtualDatabase.PossuiQuilos ? repositorioVisivel.Sum(r => r.QuilosTotal) : 0;
            double litros = VirtualDatabase.PossuiLitros ? repositorioVisivel.Sum(r => r.LitrosTotal) : 0;
            double metros = VirtualDatabase.PossuiMetros ? repositorioVisivel.Sum(r => r.MetrosTotal) : 0;

            decimal valor1 = VirtualDatabase.PossuiValor1 ? repositorioVisivel.Sum(r => r.Valor1Total) : 0;
            decimal valor2 = VirtualDatabase.PossuiValor2 ? repositorioVisivel.Sum(r => r.Valor2Total) : 0;
            decimal valor3 = VirtualDatabase.PossuiValor3 ? repositorioVisivel.Sum(r => r.Valor3Total) : 0;
            decimal valor4 = VirtualDatabase.PossuiValor4 ? repositorioVisivel.Sum(r => r.Valor4Total) : 0;
            decimal valor5 = VirtualDatabase.PossuiValor5 ? repositorioVisivel.Sum(r => r.Valor5Total) : 0;

            int pedidos = repositorioVisivel.Sum(r => r.Pedidos);
            int quantidadeClientes = repositorioVisivel.Count();
            // The singular form is used only for exactly one customer; zero reads "0 clientes".
            string tipo = quantidadeClientes == 1 ? "cliente" : "clientes";

            ClienteHeader = new ColunaTotal("Cliente", $"{quantidadeClientes.FormatAsNumeric()} {tipo}");

            // Position and ABC class have no meaningful sum, so their headers show "-".
            ClassificacaoHeader = new ColunaTotal("Classificação ABC", "-");

            PosicaoHeader = new ColunaTotal("Posição", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            if (VirtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor", valor.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                // Unfiltered, the header shows the fixed value 1 rather than a sum. Filtered, it
                // adds up the visible rows' own shares on that same scale, so rows with 0.40, 0.25
                // and 0.10 give 0.75. The other percentage headers below repeat this rule.
                float valorPercentual = filtrado ? repositorioVisivel.Sum(r => r.ValorPercentual) : 1;
                ValorPercentualHeader = new ColunaTotal("% Valor", valorPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

                // Ticket is total value over total orders: 1500 over 3 orders gives 500. Zero
                // orders yields 0 instead of letting the decimal division throw.
                decimal ticketMedio = pedidos != 0 ? valor / pedidos : 0;
                TicketMedioHeader = new ColunaTotal("Ticket médio", ticketMedio.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

                if (VirtualDatabase.PossuiValor)
                {
                    // The monthly average uses the selected date range of the database, not the
                    // dates of the visible rows.
                    decimal valorPorMes = CalculadoraKPI.ValorMedioPorMes(valor,
                                                                          VirtualDatabase.DataInicialSelecionada,
                                                                          VirtualDatabase.DataFinalSelecionada);

                    ValorPorMesHeader = new ColunaTotal("Valor médio por mês", valorPorMes.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
                }

                // Lifetime and last-sale value are per-customer figures with no total, so they
                // show "-". They are built only inside the value block.
                TempoDeVidaHeader = new ColunaTotal("Tempo de vida (em dias)", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
                ValorUltimaVendaHeader = new ColunaTotal("Valor da última venda", "-", eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);
            }

            if (VirtualDatabase.PossuiRentabilidade)
            {
                rentabilidade = repositorioVisivel.Sum(r => r.RentabilidadeTotal);
                // Profitability and its percentage follow the same flag-guarded,
                // filtered-versus-unfiltered rule as value.
                RentabilidadeHeader = new ColunaTotal("Rentabilidade", rentabilidade.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                float rentabilidadePercentual = filtrado ? repositorioVisivel.Sum(r => r.RentabilidadePercentual) : 1;
                RentabilidadePercentualHeader = new ColunaTotal("% Rentabilidade", rentabilidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor && VirtualDatabase.PossuiRentabilidade)
            {
                // Uses the value and profitability totals of the visible rows computed above.
                // Requiring both flags ensures neither input is a placeholder 0.
                float margem = CalculadoraKPI.Margem(valor, rentabilidade);
                MargemHeader = new ColunaTotal("Margem", margem.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            }

            // Quantity is shown for every database, so its headers are built unconditionally.
            QuantidadeHeader = new ColunaTotal("Quantidade", quantidade.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            float quantidadePercentual = filtrado ? repositorioVisivel.Sum(r => r.QuantidadePercentual) : 1;
            QuantidadePercentualHeader = new ColunaTotal("% Quantidade", quantidadePercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

            if (VirtualDatabase.PossuiLitros)
            {
                // The column caption comes from the database's plural description for the measure,
                // and the percentage caption prefixes it with "% ". Physical measures are shown
                // with two decimal places.
                string nomeTipoLitros = VirtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                LitrosHeader = new ColunaTotal(nomeTipoLitros, litros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                float litrosPercentual = filtrado ? repositorioVisivel.Sum(r => r.LitrosPercentual) : 1;
                LitrosPercentualHeader = new ColunaTotal($"% {nomeTipoLitros}", litrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiQuilos)
            {
                string nomeTipoQuilos = VirtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                QuilosHeader = new ColunaTotal(nomeTipoQuilos, quilos.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                float quilosPercentual = filtrado ? repositorioVisivel.Sum(r => r.QuilosPercentual) : 1;
                QuilosPercentualHeader = new ColunaTotal($"% {nomeTipoQuilos}", quilosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiMetros)
            {
                string nomeTipoMetros = VirtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                MetrosHeader = new ColunaTotal(nomeTipoMetros, metros.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

                float metrosPercentual = filtrado ? repositorioVisivel.Sum(r => r.MetrosPercentual) : 1;
                MetrosPercentualHeader = new ColunaTotal($"% {nomeTipoMetros}", metrosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor1)
            {
                // The five additional values use the same caption lookup, formatted as money.
                string nomeTipoValor1 = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                Valor1Header = new ColunaTotal(nomeTipoValor1, valor1.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float valor1Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor1Percentual) : 1;
                Valor1PercentualHeader = new ColunaTotal($"% {nomeTipoValor1}", valor1Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor2)
            {
                string nomeTipoValor2 = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                Valor2Header = new ColunaTotal(nomeTipoValor2, valor2.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float valor2Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor2Percentual) : 1;
                Valor2PercentualHeader = new ColunaTotal($"% {nomeTipoValor2}", valor2Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor3)
            {
                string nomeTipoValor3 = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                Valor3Header = new ColunaTotal(nomeTipoValor3, valor3.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float valor3Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor3Percentual) : 1;
                Valor3PercentualHeader = new ColunaTotal($"% {nomeTipoValor3}", valor3Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor4)
            {
                string nomeTipoValor4 = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                Valor4Header = new ColunaTotal(nomeTipoValor4, valor4.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float valor4Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor4Percentual) : 1;
                Valor4PercentualHeader = new ColunaTotal($"% {nomeTipoValor4}", valor4Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            if (VirtualDatabase.PossuiValor5)
            {
                string nomeTipoValor5 = VirtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                Valor5Header = new ColunaTotal(nomeTipoValor5, valor5.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);

                float valor5Percentual = filtrado ? repositorioVisivel.Sum(r => r.Valor5Percentual) : 1;
                Valor5PercentualHeader = new ColunaTotal($"% {nomeTipoValor5}", valor5Percentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            }

            PedidosHeader = new ColunaTotal("Pedidos", pedidos.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            // Orders use the KPI highlight colour but the same percentage rule as the measures.
            float pedidosPercentual = filtrado ? repositorioVisivel.Sum(r => r.PedidosPercentual) : 1;
            PedidosPercentualHeader = new ColunaTotal("% Pedidos", pedidosPercentual.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);

            // Purchase interval and last sale are per-customer figures, so their totals show "-".
            DiasEntrePedidosHeader = new ColunaTotal("Compra a cada quantos dias", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            UltimaVendaHeader = new ColunaTotal("Última venda", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

            // When filtered, the total is "-" and the count is not used. Otherwise it counts all
            // of the database's Representantes, not only those of the visible rows. The singular
            // description is used for exactly one, and the caption is lower-cased.
            int quantidadeRepresentantes = filtrado ? 0 : VirtualDatabase.Representantes.Count();
            string nomeTipoRepresentante = (quantidadeRepresentantes == 1 ? VirtualDatabase.DescricaoTipoSingular(eTipo.Representante) : VirtualDatabase.DescricaoTipoPlural(eTipo.Representante)).ToLower();
            RepresentantesHeader = new ColunaTotal("Representantes", filtrado ? "-" : $"{quantidadeRepresentantes.FormatAsNumeric()} {nomeTipoRepresentante}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            CNPJHeader = new ColunaTotal("CNPJ", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            EnderecoHeader = new ColunaTotal("Endereço", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            // Cities are counted as distinct city-and-state pairs, because anonymous types compare
            // by value. A city name that appears in two states counts as 2.
            int quantidadeDeCidades = repositorioVisivel.Select(r => new { r.Cidade, r.Estado }).Distinct().Count();
            CidadeHeader = new ColunaTotal("Cidade", $"{quantidadeDeCidades.FormatAsNumeric()} {(quantidadeDeCidades == 1 ? "cidade" : "cidades")}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            // States are counted by the state value alone.
            int quantidadeDeEstados = repositorioVisivel.Select(r => r.Estado).Distinct().Count();
            EstadoHeader = new ColunaTotal("Estado", $"{quantidadeDeEstados.FormatAsNumeric()} {(quantidadeDeEstados == 1 ? "estado" : "estados")}", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            CEPHeader = new ColunaTotal("CEP", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            TelefoneHeader = new ColunaTotal("Telefone", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            EmailHeader = new ColunaTotal("Email", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
            ObservacoesHeader = new ColunaTotal("Observações", "-", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        }

        #endregion

        #region rotinas internas

        /// <summary>
        /// async void, so any failure is caught and logged here instead of escaping to the
        /// dispatcher. DataGridVisivel becomes true only after a successful load. WPF raises Loaded
        /// again whenever the control re-enters the visual tree, and each time the report is
        /// reloaded.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                await AtualizaAsync();
                DataGridVisivel = true;
                Log.Information(Nome);
                TelemetriaStorage.RegistrarEvento("Relatório de curva ABC por cliente");
            }
            catch (Exception erro)
            {
                Log.Error(erro, "Erro ao carregar módulo {Nome}", Nome);
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
            }
        }

        /// <summary>
        /// Does nothing before the first load. A blank term marks every row visible; otherwise each
        /// row's visibility comes from matching the term against its searchable properties. The
        /// visible list and totals are then rebuilt.
        /// </summary>
        public async void Busca(string termo)
        {
            if (_repositorio == null) return;

            if (string.IsNullOrWhiteSpace(termo))
            {
                foreach (var item in _repositorio)
                {
                    item.Visivel = true;
                }
            }
            else
            {
                // Uses reflection to find the row properties marked with PesquisavelNaView. Adding
                // that attribute to a property makes it searchable without touching this code.
                var pesquisaveis = typeof(RelatorioCurvaABCClienteList).GetProperties()
                   .Where(p => Attribute.IsDefined(p, typeof(PesquisavelNaView)));

                var busca = new BuscaHelper(termo);
                foreach (var item in _repositorio)
                {
                    // Null property values become empty strings. The values are passed to
                    // BuscaHelper in the order GetProperties returns them.
                    var valores = pesquisaveis.Select(x => x.GetValue(item)?.ToString() ?? "").ToArray();
                    item.Visivel = busca.EhVisivel(valores);
                }
            }

            // Rebuilds RepositorioVisivel and the totals, so the footer reflects only the matching
            // rows.
            await CarregaRelatorioAsync();

            // Selecting all rows raises SelectionChanged, which sends every selected customer to
            // the host as a filter. A blank term changes no selection.
            if (!string.IsNullOrWhiteSpace(termo)) // busca salva na tela sera selecionada
                dataGridClientes.SelectAll();
        }

        public string GetCSVContent()
        {
            // The CSV is produced from the grid by an extension method, not from the row lists.
            return dataGridClientes.GetCSVFromObject();
        }

        private void dataGridClientes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Each selected row becomes a Cliente filter carrying its ClienteID and name. An empty
            // selection sends an empty list.
            var filtrosSelecionados = dataGridClientes.SelectedItems
                .Cast<RelatorioCurvaABCClienteList>()
                .Select(item => new Filtro(Cyreren.Services.Model.eTipo.Cliente, item.ClienteID, item.Cliente));

            FiltrosSelecionadosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtrosSelecionados.ToList()));
        }

        public async Task AtualizaAsync()
        {
            // The classification is fetched before Carregando is set, so the loading state starts
            // only when the row list is being built.
            var clientesClassificacao = await CurvaABCService.GetClienteClassificacao(VirtualDatabase,
                                                                                       ClasseA,
                                                                                       ClasseB,
                                                                                       ClasseC,
                                                                                       ClassificarPor);

            // Progress is reset before the loading flag is raised, so a progress display does not
            // briefly show the previous run's value.
            Progresso = 0;
            Carregando = true;

            // Builds the full row list on the thread pool. The list builder reports progress
            // through _progresso, and the result is assigned to _repositorio inside the task.
            await Task.Run(() => _repositorio = RelatorioCurvaABCClienteList.Lista(VirtualDatabase, clientesClassificacao.ToList(), _progresso).ToList());

            // Must follow the assignment above, because CarregaRelatorioAsync filters
            // _repositorio.
            await CarregaRelatorioAsync();

            Carregando = false;

            // Raised only after the visible list and the totals are in place.
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            // Copies through the grid extension Copiar, separately from the grid's own copy
            // command.
            dataGridClientes.Copiar();
        }

        public async Task SaveExcelFile(string caminho)
        {
            // The DataTable is built from the grid together with RepositorioVisivel, so only the
            // rows matching the current search are exported.
            await ExcelHelpers.SaveExcelFileAsync(dataGridClientes.ToDataTable(RepositorioVisivel), caminho);
        }

        #endregion
    }
}
