/*
 * Shows a per-status breakdown of client activity in a data grid, with a totals header above each
 * column. On Loaded, AtualizaAsync builds the full row list on a worker thread, reporting progress
 * through _progresso. CarregaRelatorioAsync then keeps only the rows flagged Visivel and passes
 * them to CarregaTotais, which fills one ColunaTotal property per column. VisibilidadeColunas
 * switches columns on or off from the database's capability flags and the percentage option. Every
 * bindable property raises PropertyChanged only when its value actually changes. Selecting grid
 * rows turns the chosen activity types into client filters that are raised to the host through
 * FiltrosSelecionadosAlterados.
 */
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes
{
    /// <summary>
    /// Lógica interna para RelatorioAtividadeClienteStatus.xaml
    /// </summary>
    public partial class RelatorioAtividadeClienteStatus : UserControl, AberturasEPerdas.IRelatorioAtividade, System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// Source of the client data, the capability flags (PossuiValor, PossuiLitros and so on),
        /// the selected date and period, and the plural unit labels. It is set once in the
        /// constructor and only read after that.
        /// </summary>
        readonly Database _virtualDatabase;
        /// <summary>
        /// Set from the constructor. When false, UserControl_Loaded turns off the grid's clipboard
        /// copy mode so rows cannot be copied out of it.
        /// </summary>
        bool _permiteExportar;
        /// <summary>
        /// Every row built by the last AtualizaAsync, hidden ones included. It stays null until the
        /// first load finishes, and PossuiResultado relies on that null. CarregaRelatorioAsync
        /// compares its Count with the visible subset to decide whether a filter is active.
        /// </summary>
        private List<RelatorioAtividadeClienteStatusList> _repositorio;
        /// <summary>
        /// Created in the constructor on the UI thread. Progress&lt;T&gt; captures the current
        /// SynchronizationContext at construction, so reports made from the worker thread inside
        /// AtualizaAsync reach _progresso_ProgressChanged on the UI thread.
        /// </summary>
        readonly Progress<double> _progresso;
        /// <summary>
        /// Backing value for Progresso. AtualizaAsync resets it to 0 before each reload, and the
        /// progress callback then updates it.
        /// </summary>
        double _valorProgresso;
        public double Progresso
        {
            get => _valorProgresso;
            set
            {
                // Exact double comparison. Repeated reports of the same fraction raise no
                // PropertyChanged, so the bound progress indicator is not redrawn for nothing.
                if (_valorProgresso == value) return;
                _valorProgresso = value;
                OnPropertyChanged();
            }
        }

        bool _carregando;
        /// <summary>
        /// True only while AtualizaAsync is running. It can only be set from inside the control.
        /// </summary>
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

        /// <summary>
        /// The rows the grid binds to: the subset of _repositorio whose Visivel flag is true. Excel
        /// export and the totals are computed from this list, not from the full repository.
        /// </summary>
        List<RelatorioAtividadeClienteStatusList> _repositorioVisivel;
        public List<RelatorioAtividadeClienteStatusList> RepositorioVisivel
        {
            get => _repositorioVisivel;
            private set
            {
                // Equals on two List instances compares references. The new list that
                // CarregaRelatorioAsync builds on every reload is therefore always a different
                // object and always raises PropertyChanged, even when it holds the same rows.
                if (Equals(_repositorioVisivel, value)) return;
                _repositorioVisivel = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Starts false and is set to true only after the first load and the column setup in
        /// UserControl_Loaded have finished. This way the grid does not appear with stale headers
        /// or with every column shown.
        /// </summary>
        bool _dataGridVisivel;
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

        /// <summary>
        /// Totals header for the type column. Its text counts the selected activity types rather
        /// than rows; CarregaTotais builds it.
        /// </summary>
        ColunaTotal _tipoHeader;
        public ColunaTotal TipoHeader
        {
            get => _tipoHeader;
            set
            {
                // Every header property uses the same guard. Whether a freshly built ColunaTotal
                // counts as equal to the old one depends on how that type defines equality. When
                // it compares equal, the binding is not refreshed.
                if (Equals(_tipoHeader, value)) return;
                _tipoHeader = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Client-count header. Its value is the sum of QuantidadeClientes over the visible rows
        /// and is shown with the KPI highlight.
        /// </summary>
        ColunaTotal _quantidadeClientesHeader;
        public ColunaTotal QuantidadeClientesHeader
        {
            get => _quantidadeClientesHeader;
            set
            {
                if (Equals(_quantidadeClientesHeader, value)) return;
                _quantidadeClientesHeader = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Always built with the fixed text 100%, because the visible rows together are the whole
        /// being compared.
        /// </summary>
        ColunaTotal _percentualClientesHeader;
        public ColunaTotal PercentualClientesHeader
        {
            get => _percentualClientesHeader;
            set
            {
                if (Equals(_percentualClientesHeader, value)) return;
                _percentualClientesHeader = value;
                OnPropertyChanged();
            }
        }

        //-------

        ColunaTotal _valorHeader;
        /// <summary>
        /// Header for the value column, set only when the database has PossuiValor. Otherwise it
        /// keeps whatever it held before, which is null until it is first set.
        /// </summary>
        public ColunaTotal ValorHeader
        {
            get => _valorHeader;
            set
            {
                if (Equals(_valorHeader, value)) return;
                _valorHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _percentualValorHeader;
        public ColunaTotal PercentualValorHeader
        {
            get => _percentualValorHeader;
            set
            {
                if (Equals(_percentualValorHeader, value)) return;
                _percentualValorHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valorMedioClienteHeader;
        /// <summary>
        /// Average value per client: the value total divided by the client count, or 0 when the
        /// count is 0.
        /// </summary>
        public ColunaTotal ValorMedioClienteHeader
        {
            get => _valorMedioClienteHeader;
            set
            {
                if (Equals(_valorMedioClienteHeader, value)) return;
                _valorMedioClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //---------

        ColunaTotal _rentabilidadeHeader;
        /// <summary>
        /// Profitability header group, filled only when PossuiRentabilidade is true. It has the
        /// same three parts as the value group: total, fixed 100% share, and average per client.
        /// </summary>
        public ColunaTotal RentabilidadeHeader
        {
            get => _rentabilidadeHeader;
            set
            {
                if (Equals(_rentabilidadeHeader, value)) return;
                _rentabilidadeHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _percentualRentabilidadeHeader;
        public ColunaTotal PercentualRentabilidadeHeader
        {
            get => _percentualRentabilidadeHeader;
            set
            {
                if (Equals(_percentualRentabilidadeHeader, value)) return;
                _percentualRentabilidadeHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _rentabilidadeMediaClienteHeader;
        public ColunaTotal RentabilidadeMediaClienteHeader
        {
            get => _rentabilidadeMediaClienteHeader;
            set
            {
                if (Equals(_rentabilidadeMediaClienteHeader, value)) return;
                _rentabilidadeMediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //------

        ColunaTotal _quantidadeHeader;
        /// <summary>
        /// Quantity headers are built on every reload, with no capability check, unlike the
        /// optional unit and value groups.
        /// </summary>
        public ColunaTotal QuantidadeHeader
        {
            get => _quantidadeHeader;
            set
            {
                if (Equals(_quantidadeHeader, value)) return;
                _quantidadeHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _percentualQuantidadeHeader;
        public ColunaTotal PercentualQuantidadeHeader
        {
            get => _percentualQuantidadeHeader;
            set
            {
                if (Equals(_percentualQuantidadeHeader, value)) return;
                _percentualQuantidadeHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _quantidadeMediaClienteHeader;
        /// <summary>
        /// Average quantity per client, formatted with one decimal place. The litre, kilo and metre
        /// averages use two.
        /// </summary>
        public ColunaTotal QuantidadeMediaClienteHeader
        {
            get => _quantidadeMediaClienteHeader;
            set
            {
                if (Equals(_quantidadeMediaClienteHeader, value)) return;
                _quantidadeMediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //------

        ColunaTotal _quilosHeader;
        /// <summary>
        /// Kilo headers are filled only when PossuiQuilos is true. Their caption comes from the
        /// database's plural label for that unit, not from a fixed text.
        /// </summary>
        public ColunaTotal QuilosHeader
        {
            get => _quilosHeader;
            set
            {
                if (Equals(_quilosHeader, value)) return;
                _quilosHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _percentualQuilosHeader;
        public ColunaTotal PercentualQuilosHeader
        {
            get => _percentualQuilosHeader;
            set
            {
                if (Equals(_percentualQuilosHeader, value)) return;
                _percentualQuilosHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _quilosMediaClienteHeader;
        public ColunaTotal QuilosMediaClienteHeader
        {
            get => _quilosMediaClienteHeader;
            set
            {
                if (Equals(_quilosMediaClienteHeader, value)) return;
                _quilosMediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //------

        ColunaTotal _litrosHeader;
        /// <summary>
        /// Litre header group. Like kilos and metres, its caption comes from DescricaoTipoPlural,
        /// and the average caption uses that label in lower case.
        /// </summary>
        public ColunaTotal LitrosHeader
        {
            get => _litrosHeader;
            set
            {
                if (Equals(_litrosHeader, value)) return;
                _litrosHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _percentualLitrosHeader;
        public ColunaTotal PercentualLitrosHeader
        {
            get => _percentualLitrosHeader;
            set
            {
                if (Equals(_percentualLitrosHeader, value)) return;
                _percentualLitrosHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _litrosMediaClienteHeader;
        public ColunaTotal LitrosMediaClienteHeader
        {
            get => _litrosMediaClienteHeader;
            set
            {
                if (Equals(_litrosMediaClienteHeader, value)) return;
                _litrosMediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //------

        ColunaTotal _metrosHeader;
        /// <summary>
        /// Metre header group, filled only when PossuiMetros is true. The total and the average are
        /// both formatted with two decimal places.
        /// </summary>
        public ColunaTotal MetrosHeader
        {
            get => _metrosHeader;
            set
            {
                if (Equals(_metrosHeader, value)) return;
                _metrosHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _percentualMetrosHeader;
        public ColunaTotal PercentualMetrosHeader
        {
            get => _percentualMetrosHeader;
            set
            {
                if (Equals(_percentualMetrosHeader, value)) return;
                _percentualMetrosHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _metrosMediaClienteHeader;
        public ColunaTotal MetrosMediaClienteHeader
        {
            get => _metrosMediaClienteHeader;
            set
            {
                if (Equals(_metrosMediaClienteHeader, value)) return;
                _metrosMediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //-------

        ColunaTotal _valor1Header;
        /// <summary>
        /// First of five generic value slots, Valor1 to Valor5. Each slot is filled only when its
        /// own PossuiValorN flag is set and takes its caption from the database, so the shown text
        /// depends on how that database labels the slot.
        /// </summary>
        public ColunaTotal Valor1Header
        {
            get => _valor1Header;
            set
            {
                if (Equals(_valor1Header, value)) return;
                _valor1Header = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor1PercentualHeader;
        public ColunaTotal Valor1PercentualHeader
        {
            get => _valor1PercentualHeader;
            set
            {
                if (Equals(_valor1PercentualHeader, value)) return;
                _valor1PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor1MediaClienteHeader;
        public ColunaTotal Valor1MediaClienteHeader
        {
            get => _valor1MediaClienteHeader;
            set
            {
                if (Equals(_valor1MediaClienteHeader, value)) return;
                _valor1MediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //---------

        ColunaTotal _valor2Header;
        /// <summary>
        /// Second generic value slot, built like Valor1: money total, 100% share, and money average
        /// per client.
        /// </summary>
        public ColunaTotal Valor2Header
        {
            get => _valor2Header;
            set
            {
                if (Equals(_valor2Header, value)) return;
                _valor2Header = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor2PercentualHeader;
        public ColunaTotal Valor2PercentualHeader
        {
            get => _valor2PercentualHeader;
            set
            {
                if (Equals(_valor2PercentualHeader, value)) return;
                _valor2PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor2MediaClienteHeader;
        public ColunaTotal Valor2MediaClienteHeader
        {
            get => _valor2MediaClienteHeader;
            set
            {
                if (Equals(_valor2MediaClienteHeader, value)) return;
                _valor2MediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //--------

        ColunaTotal _valor3Header;
        /// <summary>
        /// Third generic value slot, built the same way as the first two.
        /// </summary>
        public ColunaTotal Valor3Header
        {
            get => _valor3Header;
            set
            {
                if (Equals(_valor3Header, value)) return;
                _valor3Header = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor3PercentualHeader;
        public ColunaTotal Valor3PercentualHeader
        {
            get => _valor3PercentualHeader;
            set
            {
                if (Equals(_valor3PercentualHeader, value)) return;
                _valor3PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor3MediaClienteHeader;
        public ColunaTotal Valor3MediaClienteHeader
        {
            get => _valor3MediaClienteHeader;
            set
            {
                if (Equals(_valor3MediaClienteHeader, value)) return;
                _valor3MediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //-------

        ColunaTotal _valor4Header;
        /// <summary>
        /// Fourth generic value slot, built the same way as the others.
        /// </summary>
        public ColunaTotal Valor4Header
        {
            get => _valor4Header;
            set
            {
                if (Equals(_valor4Header, value)) return;
                _valor4Header = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor4PercentualHeader;
        public ColunaTotal Valor4PercentualHeader
        {
            get => _valor4PercentualHeader;
            set
            {
                if (Equals(_valor4PercentualHeader, value)) return;
                _valor4PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor4MediaClienteHeader;
        public ColunaTotal Valor4MediaClienteHeader
        {
            get => _valor4MediaClienteHeader;
            set
            {
                if (Equals(_valor4MediaClienteHeader, value)) return;
                _valor4MediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //-----

        ColunaTotal _valor5Header;
        /// <summary>
        /// Fifth generic value slot, built the same way as the others.
        /// </summary>
        public ColunaTotal Valor5Header
        {
            get => _valor5Header;
            set
            {
                if (Equals(_valor5Header, value)) return;
                _valor5Header = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor5PercentualHeader;
        public ColunaTotal Valor5PercentualHeader
        {
            get => _valor5PercentualHeader;
            set
            {
                if (Equals(_valor5PercentualHeader, value)) return;
                _valor5PercentualHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _valor5MediaClienteHeader;
        public ColunaTotal Valor5MediaClienteHeader
        {
            get => _valor5MediaClienteHeader;
            set
            {
                if (Equals(_valor5MediaClienteHeader, value)) return;
                _valor5MediaClienteHeader = value;
                OnPropertyChanged();
            }
        }

        //------

        ColunaTotal _pedidosHeader;
        /// <summary>
        /// Order-count header. It sums Pedidos over the visible rows and is always built.
        /// </summary>
        public ColunaTotal PedidosHeader
        {
            get => _pedidosHeader;
            set
            {
                if (Equals(_pedidosHeader, value)) return;
                _pedidosHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _pedidosPercentualHeader;
        /// <summary>
        /// Unlike the other percentage headers, this one is not fixed at 100%. When rows are
        /// hidden, it shows the summed share of the visible rows.
        /// </summary>
        public ColunaTotal PedidosPercentualHeader
        {
            get => _pedidosPercentualHeader;
            set
            {
                if (Equals(_pedidosPercentualHeader, value)) return;
                _pedidosPercentualHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _margemHeader;
        /// <summary>
        /// Margin header, computed by CalculadoraKPI.Margem from the value and profitability
        /// totals. Its column is visible only when the database has both.
        /// </summary>
        public ColunaTotal MargemHeader
        {
            get => _margemHeader;
            set
            {
                if (Equals(_margemHeader, value)) return;
                _margemHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _ticketMedioHeader;
        /// <summary>
        /// Average ticket header, computed by CalculadoraKPI.TicketMedio from the value total and
        /// the order total.
        /// </summary>
        public ColunaTotal TicketMedioHeader
        {
            get => _ticketMedioHeader;
            set
            {
                if (Equals(_ticketMedioHeader, value)) return;
                _ticketMedioHeader = value;
                OnPropertyChanged();
            }
        }

        ColunaTotal _tempoDeVidaHeader;
        /// <summary>
        /// Lifetime header. Its total cell is always a dash plus a tooltip text; no total is
        /// computed for this column.
        /// </summary>
        public ColunaTotal TempoDeVidaHeader
        {
            get => _tempoDeVidaHeader;
            set
            {
                if (Equals(_tempoDeVidaHeader, value)) return;
                _tempoDeVidaHeader = value;
                OnPropertyChanged();
            }
        }

        //-------------

        bool _percentualClientesVisivel = true;
        /// <summary>
        /// Column visibility flags start as true, so every column shows until VisibilidadeColunas
        /// runs after the first load. The grid is kept hidden until then by DataGridVisivel.
        /// </summary>
        public bool PercentualClientesVisivel
        {
            get => _percentualClientesVisivel;
            set
            {
                if (_percentualClientesVisivel == value) return;
                _percentualClientesVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _valorVisivel = true;
        /// <summary>
        /// The value column and its per-client average share one flag source, PossuiValor. The
        /// percentage column also needs the constructor's colunasPercentual option.
        /// </summary>
        public bool ValorVisivel
        {
            get => _valorVisivel;
            set
            {
                if (_valorVisivel == value) return;
                _valorVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _percentualValorVisivel = true;
        public bool PercentualValorVisivel
        {
            get => _percentualValorVisivel;
            set
            {
                if (_percentualValorVisivel == value) return;
                _percentualValorVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _valorMedioClienteVisivel = true;
        public bool ValorMedioClienteVisivel
        {
            get => _valorMedioClienteVisivel;
            set
            {
                if (_valorMedioClienteVisivel == value) return;
                _valorMedioClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _rentabilidadeVisivel = true;
        /// <summary>
        /// Profitability visibility follows PossuiRentabilidade, with the percentage column also
        /// gated by _colunasPercentual.
        /// </summary>
        public bool RentabilidadeVisivel
        {
            get => _rentabilidadeVisivel;
            set
            {
                if (_rentabilidadeVisivel == value) return;
                _rentabilidadeVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _percentualRentabilidadeVisivel = true;
        public bool PercentualRentabilidadeVisivel
        {
            get => _percentualRentabilidadeVisivel;
            set
            {
                if (_percentualRentabilidadeVisivel == value) return;
                _percentualRentabilidadeVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _rentabilidadeMediaClienteVisivel = true;
        public bool RentabilidadeMediaClienteVisivel
        {
            get => _rentabilidadeMediaClienteVisivel;
            set
            {
                if (_rentabilidadeMediaClienteVisivel == value) return;
                _rentabilidadeMediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _percentualQuantidadeVisivel = true;
        /// <summary>
        /// Percentage columns for quantity, clients and orders depend only on _colunasPercentual,
        /// because their base data is always present.
        /// </summary>
        public bool PercentualQuantidadeVisivel
        {
            get => _percentualQuantidadeVisivel;
            set
            {
                if (_percentualQuantidadeVisivel == value) return;
                _percentualQuantidadeVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _pedidosPercentualVisivel = true;
        public bool PedidosPercentualVisivel
        {
            get => _pedidosPercentualVisivel;
            set
            {
                if (_pedidosPercentualVisivel == value) return;
                _pedidosPercentualVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _quilosVisivel = true;
        /// <summary>
        /// Kilo visibility flags. All three follow PossuiQuilos, and the percentage flag also
        /// requires _colunasPercentual.
        /// </summary>
        public bool QuilosVisivel
        {
            get => _quilosVisivel;
            set
            {
                if (_quilosVisivel == value) return;
                _quilosVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _percentualQuilosVisivel = true;
        public bool PercentualQuilosVisivel
        {
            get => _percentualQuilosVisivel;
            set
            {
                if (_percentualQuilosVisivel == value) return;
                _percentualQuilosVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _quilosMediaClienteVisivel = true;
        public bool QuilosMediaClienteVisivel
        {
            get => _quilosMediaClienteVisivel;
            set
            {
                if (_quilosMediaClienteVisivel == value) return;
                _quilosMediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        //----

        bool _litrosVisivel = true;
        /// <summary>
        /// Litre visibility flags, set in VisibilidadeColunas with the same rule as kilos.
        /// </summary>
        public bool LitrosVisivel
        {
            get => _litrosVisivel;
            set
            {
                if (_litrosVisivel == value) return;
                _litrosVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _percentualLitrosVisivel = true;
        public bool PercentualLitrosVisivel
        {
            get => _percentualLitrosVisivel;
            set
            {
                if (_percentualLitrosVisivel == value) return;
                _percentualLitrosVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _litrosMediaClienteVisivel = true;
        public bool LitrosMediaClienteVisivel
        {
            get => _litrosMediaClienteVisivel;
            set
            {
                if (_litrosMediaClienteVisivel == value) return;
                _litrosMediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        //--------

        bool _metrosVisivel = true;
        /// <summary>
        /// Metre visibility flags, set in VisibilidadeColunas with the same rule as kilos.
        /// </summary>
        public bool MetrosVisivel
        {
            get => _metrosVisivel;
            set
            {
                if (_metrosVisivel == value) return;
                _metrosVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _percentualMetrosVisivel = true;
        public bool PercentualMetrosVisivel
        {
            get => _percentualMetrosVisivel;
            set
            {
                if (_percentualMetrosVisivel == value) return;
                _percentualMetrosVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _metrosMediaClienteVisivel = true;
        public bool MetrosMediaClienteVisivel
        {
            get => _metrosMediaClienteVisivel;
            set
            {
                if (_metrosMediaClienteVisivel == value) return;
                _metrosMediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        //-------

        bool _valor1Visivel = true;
        /// <summary>
        /// Visibility for the generic value slots. Each slot's three columns follow its own
        /// PossuiValorN flag, and the percentage column also needs _colunasPercentual.
        /// </summary>
        public bool Valor1Visivel
        {
            get => _valor1Visivel;
            set
            {
                if (_valor1Visivel == value) return;
                _valor1Visivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor1PercentualVisivel = true;
        public bool Valor1PercentualVisivel
        {
            get => _valor1PercentualVisivel;
            set
            {
                if (_valor1PercentualVisivel == value) return;
                _valor1PercentualVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor1MediaClienteVisivel = true;
        public bool Valor1MediaClienteVisivel
        {
            get => _valor1MediaClienteVisivel;
            set
            {
                if (_valor1MediaClienteVisivel == value) return;
                _valor1MediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        //--------

        bool _valor2Visivel = true;
        public bool Valor2Visivel
        {
            get => _valor2Visivel;
            set
            {
                if (_valor2Visivel == value) return;
                _valor2Visivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor2PercentualVisivel = true;
        public bool Valor2PercentualVisivel
        {
            get => _valor2PercentualVisivel;
            set
            {
                if (_valor2PercentualVisivel == value) return;
                _valor2PercentualVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor2MediaClienteVisivel = true;
        public bool Valor2MediaClienteVisivel
        {
            get => _valor2MediaClienteVisivel;
            set
            {
                if (_valor2MediaClienteVisivel == value) return;
                _valor2MediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        //------

        bool _valor3Visivel = true;
        public bool Valor3Visivel
        {
            get => _valor3Visivel;
            set
            {
                if (_valor3Visivel == value) return;
                _valor3Visivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor3PercentualVisivel = true;
        public bool Valor3PercentualVisivel
        {
            get => _valor3PercentualVisivel;
            set
            {
                if (_valor3PercentualVisivel == value) return;
                _valor3PercentualVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor3MediaClienteVisivel = true;
        public bool Valor3MediaClienteVisivel
        {
            get => _valor3MediaClienteVisivel;
            set
            {
                if (_valor3MediaClienteVisivel == value) return;
                _valor3MediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        //------

        bool _valor4Visivel = true;
        public bool Valor4Visivel
        {
            get => _valor4Visivel;
            set
            {
                if (_valor4Visivel == value) return;
                _valor4Visivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor4PercentualVisivel = true;
        public bool Valor4PercentualVisivel
        {
            get => _valor4PercentualVisivel;
            set
            {
                if (_valor4PercentualVisivel == value) return;
                _valor4PercentualVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor4MediaClienteVisivel = true;
        public bool Valor4MediaClienteVisivel
        {
            get => _valor4MediaClienteVisivel;
            set
            {
                if (_valor4MediaClienteVisivel == value) return;
                _valor4MediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        //------

        bool _valor5Visivel = true;
        public bool Valor5Visivel
        {
            get => _valor5Visivel;
            set
            {
                if (_valor5Visivel == value) return;
                _valor5Visivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor5PercentualVisivel = true;
        public bool Valor5PercentualVisivel
        {
            get => _valor5PercentualVisivel;
            set
            {
                if (_valor5PercentualVisivel == value) return;
                _valor5PercentualVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _valor5MediaClienteVisivel = true;
        public bool Valor5MediaClienteVisivel
        {
            get => _valor5MediaClienteVisivel;
            set
            {
                if (_valor5MediaClienteVisivel == value) return;
                _valor5MediaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        //------

        bool _margemVisivel = true;
        /// <summary>
        /// Margin column visibility. It is true only when the database has both value and
        /// profitability, since the margin is derived from both totals.
        /// </summary>
        public bool MargemVisivel
        {
            get => _margemVisivel;
            set
            {
                if (_margemVisivel == value) return;
                _margemVisivel = value;
                OnPropertyChanged();
            }
        }

        bool _ticketMedioVisivel = true;
        /// <summary>
        /// No shown code assigns this flag, so the average ticket column keeps its initial true.
        /// </summary>
        public bool TicketMedioVisivel
        {
            get => _ticketMedioVisivel;
            set
            {
                if (_ticketMedioVisivel == value) return;
                _ticketMedioVisivel = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Activity type descriptors passed on to RelatorioAtividadeClienteStatusList.Lista. They
        /// are stored as the concrete ElementoTipoAtividade after a cast, so a caller must supply
        /// only that type or the Cast throws InvalidCastException.
        /// </summary>
        List<Model.ElementoTipoAtividade> _tiposAtividades;
        /// <summary>
        /// The activity types chosen by the user. It may be null: CarregaTotais treats null as zero
        /// types when building the type header text.
        /// </summary>
        Model.eTipoAtividade[] _tiposSelecionados;
        /// <summary>
        /// Passed to the row builder and used by VisibilidadeColunas to show or hide every
        /// percentage column.
        /// </summary>
        bool _colunasPercentual;

        /// <summary>
        /// Tells the host this report filters by client; SelectionChanged builds its filters with
        /// the same eTipo.Cliente.
        /// </summary>
        public eTipo TipoFiltro => eTipo.Cliente;

        /// <summary>
        /// Search is not supported here, which matches the empty Busca body.
        /// </summary>
        public bool PermiteBusca => false;

        public string Nome => "Relatório de atividade de clientes";

        /// <summary>
        /// True before the first load, while _repositorio is still null, so the host does not show
        /// a "no results" state during loading. After loading it is true only when at least one row
        /// exists; that count includes hidden rows.
        /// </summary>
        public bool PossuiResultado => _repositorio is null || _repositorio.Any();

        /// <summary>
        /// Bindable flag kept for the report interface. PossuiPainel is false, so no panel is
        /// offered.
        /// </summary>
        bool _painelVisivel;
        public bool PainelVisivel
        {
            get => _painelVisivel;
            set
            {
                if (_painelVisivel == value) return;
                _painelVisivel = value;
                OnPropertyChanged();
            }
        }

        public bool PossuiPainel => false;

        public bool PermiteVisualizarDetalheCliente => false;

        /// <summary>
        /// Raised when grid selection changes, carrying one client filter per client whose activity
        /// matches the selected types.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        /// <summary>
        /// Raised at the end of every AtualizaAsync, after rows and totals are in place.
        /// </summary>
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        /// <summary>
        /// The lists passed in are copied or cast here, but the database reference is shared with
        /// the caller. No data is loaded until the Loaded event.
        /// </summary>
        public RelatorioAtividadeClienteStatus(Database virtualDatabase, List<Model.IElementoTipoAtividade> tiposAtividades, Model.eTipoAtividade[] tiposSelecionados, bool permiteExportar, bool colunasPercentual)
        {
            // Setting DataContext before InitializeComponent means the XAML bindings resolve
            // against this control as soon as they are created.
            DataContext = this;
            InitializeComponent();

            _virtualDatabase = virtualDatabase;

            // Cast plus ToList builds a new list. The caller's list is not kept, and any element
            // that is not an ElementoTipoAtividade throws here.
            _tiposAtividades = tiposAtividades.Cast<Model.ElementoTipoAtividade>().ToList();
            _tiposSelecionados = tiposSelecionados;
            _permiteExportar = permiteExportar;
            _colunasPercentual = colunasPercentual;

            _progresso = new Progress<double>();
            // The handler only copies each reported fraction into the bindable Progresso property.
            _progresso.ProgressChanged += _progresso_ProgressChanged;
        }

        private void _progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

        /// <summary>
        /// async void event handler. The try block catches every failure and sends it to the log
        /// and telemetry, because an exception escaping an async void method would otherwise be
        /// raised on the dispatcher. WPF can raise Loaded again when the control is re-attached to
        /// the visual tree, and each time the whole report is rebuilt.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (!_permiteExportar)
                {
                    // Turning off clipboard copy at the grid level blocks Ctrl+C copying when the
                    // caller has not allowed export.
                    dataGridStatus.ClipboardCopyMode = DataGridClipboardCopyMode.None;
                }

                // Order matters here. The data load comes first; column visibility is applied
                // after it; the grid is revealed last. This way the user never sees all columns
                // briefly before the flags are applied.
                await AtualizaAsync();
                VisibilidadeColunas();
                DataGridVisivel = true;
                Log.Information(Nome);
                TelemetriaStorage.RegistrarEvento("Relatório de atividade de cliente por status");
            }
            catch (Exception exception)
            {
                // Nome fills the structured-log property and is also appended to the telemetry
                // error text.
                Log.Error(exception, "Erro ao carregar módulo {Nome}", Nome);
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
            }
        }

        /// <summary>
        /// Rebuilds the visible subset and its totals from the current _repositorio, which must
        /// already be loaded.
        /// </summary>
        private async Task CarregaRelatorioAsync()
        {
            // The Visivel filter runs on a worker thread. The assignment to RepositorioVisivel,
            // and so the PropertyChanged, happens after the await on the captured UI context.
            RepositorioVisivel = await Task.Run(() =>
            {
                return _repositorio.Where(r => r.Visivel).ToList();
            });

            // The second argument marks a filtered view. For example, 10 rows with 7 visible gives
            // 7 != 10, so filtrado is true and the order percentage is summed from the rows
            // instead of shown as the whole.
            CarregaTotais(RepositorioVisivel, RepositorioVisivel.Count != _repositorio.Count);
        }

        /// <summary>
        /// Derives each column's visibility from the database capability flags and the percentage
        /// option. It sets properties only and reads no row data.
        /// </summary>
        void VisibilidadeColunas()
        {
            // Chained assignment: the value column and the per-client value average get the same
            // flag.
            ValorVisivel = ValorMedioClienteVisivel = _virtualDatabase.PossuiValor;
            PercentualValorVisivel = _colunasPercentual && _virtualDatabase.PossuiValor;
            RentabilidadeVisivel = RentabilidadeMediaClienteVisivel = _virtualDatabase.PossuiRentabilidade;
            PercentualRentabilidadeVisivel = _colunasPercentual && _virtualDatabase.PossuiRentabilidade;
            // Margin needs both inputs, so it is shown only when value and profitability are both
            // available.
            MargemVisivel = _virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade;
            LitrosVisivel = LitrosMediaClienteVisivel = _virtualDatabase.PossuiLitros;
            PercentualLitrosVisivel = _colunasPercentual && _virtualDatabase.PossuiLitros;
            QuilosVisivel = QuilosMediaClienteVisivel = _virtualDatabase.PossuiQuilos;
            PercentualQuilosVisivel = _colunasPercentual && _virtualDatabase.PossuiQuilos;
            MetrosVisivel = MetrosMediaClienteVisivel = _virtualDatabase.PossuiMetros;
            PercentualMetrosVisivel = _colunasPercentual && _virtualDatabase.PossuiMetros;
            Valor1Visivel = Valor1MediaClienteVisivel = _virtualDatabase.PossuiValor1;
            Valor1PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor1;
            Valor2Visivel = Valor2MediaClienteVisivel = _virtualDatabase.PossuiValor2;
            Valor2PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor2;
            Valor3Visivel = Valor3MediaClienteVisivel = _virtualDatabase.PossuiValor3;
            Valor3PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor3;
            Valor4Visivel = Valor4MediaClienteVisivel = _virtualDatabase.PossuiValor4;
            Valor4PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor4;
            Valor5Visivel = Valor5MediaClienteVisivel = _virtualDatabase.PossuiValor5;
            Valor5PercentualVisivel = _colunasPercentual && _virtualDatabase.PossuiValor5;

            // These three percentage columns have base data that is always present, so only the
            // option decides them.
            PercentualClientesVisivel = _colunasPercentual;
            PercentualQuantidadeVisivel = _colunasPercentual;
            PedidosPercentualVisivel = _colunasPercentual;
        }

        /// <summary>
        /// Builds every totals header from the visible rows. Optional groups are built only when
        /// the database has that data, so their headers keep their previous value otherwise.
        /// </summary>
        void CarregaTotais(List<RelatorioAtividadeClienteStatusList> repositorioVisivel, bool filtrado)
        {
            // When the database has no value or profitability data, these totals are 0 rather than
            // sums. Margin and average ticket below still receive them.
            decimal valorTotal = _virtualDatabase.PossuiValor ? repositorioVisivel.Sum(x => x.Valor) : 0;
            decimal rentabilidadeTotal = _virtualDatabase.PossuiRentabilidade ? repositorioVisivel.Sum(x => x.Rentabilidade) : 0;
            int pedidosTotal = repositorioVisivel.Sum(x => x.Pedidos);

            // Null selection counts as 0. The text then pluralizes: 1 gives "1 tipo", 0 or 3 give
            // "0 tipos" and "3 tipos".
            int tiposSelecionados = _tiposSelecionados?.Length ?? 0;
            string tipoTotalTexto = $"{tiposSelecionados} tipo{(tiposSelecionados == 1 ? "" : "s")}";
            const string tipoTotalHeader = "Tipo";
            TipoHeader = new ColunaTotal(tipoTotalHeader, tipoTotalTexto);

            // The client count is the divisor for every per-client average below. Each average
            // checks for 0 first, so an empty view gives 0 averages instead of a division error.
            int quantidadeClientes = repositorioVisivel.Sum(x => x.QuantidadeClientes);
            QuantidadeClientesHeader = new ColunaTotal("Clientes", quantidadeClientes.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            // Percentage headers are fixed at 100% because the totals are always computed over the
            // same visible set as the rows' shares.
            PercentualClientesHeader = new ColunaTotal("% Clientes", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.KPI);

            if (_virtualDatabase.PossuiValor)
            {
                ValorHeader = new ColunaTotal("Valor total", valorTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                PercentualValorHeader = new ColunaTotal("% Valor", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                // Worked example: valorTotal 1000 over 4 clients gives 250 per client; 0 clients
                // gives 0.
                decimal valorMedioTotal = quantidadeClientes == 0 ? 0 : valorTotal / quantidadeClientes;
                ValorMedioClienteHeader = new ColunaTotal("Valor médio por cliente", valorMedioTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiRentabilidade)
            {
                RentabilidadeHeader = new ColunaTotal("Rentabilidade total", rentabilidadeTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                PercentualRentabilidadeHeader = new ColunaTotal("% Rentabilidade", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                decimal rentabilidadeMediaClienteTotal = quantidadeClientes == 0 ? 0 : rentabilidadeTotal / quantidadeClientes;
                RentabilidadeMediaClienteHeader = new ColunaTotal("Rentabilidade média por cliente", rentabilidadeMediaClienteTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            double quantidadeTotal = repositorioVisivel.Sum(x => x.Quantidade);
            QuantidadeHeader = new ColunaTotal("Quantidade total", quantidadeTotal.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            PercentualQuantidadeHeader = new ColunaTotal("% Quantidade", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
            // The quantity sum is a double. Converting the int count makes the division floating
            // point, so 7 over 2 gives 3.5, shown with one decimal place.
            double quantidadeMediaClienteTotal = quantidadeClientes == 0 ? 0 : quantidadeTotal / Convert.ToDouble(quantidadeClientes);
            QuantidadeMediaClienteHeader = new ColunaTotal("Quantidade média por cliente", quantidadeMediaClienteTotal.FormatAsNumericWithDecimalPlaces(1), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);

            if (_virtualDatabase.PossuiLitros)
            {
                // The caption comes from the database's plural label for litres and is reused, in
                // lower case, inside the average caption.
                var descLitros = _virtualDatabase.DescricaoTipoPlural(eTipo.Litros);
                double litrosTotal = repositorioVisivel.Sum(x => x.Litros);
                LitrosHeader = new ColunaTotal(descLitros, litrosTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                PercentualLitrosHeader = new ColunaTotal($"% {descLitros}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                // Dividing a double by an int promotes the int, so the average keeps its fraction.
                double litrosMediaClienteTotal = quantidadeClientes == 0 ? 0 : litrosTotal / quantidadeClientes;
                LitrosMediaClienteHeader = new ColunaTotal($"Média de {descLitros.ToLower()} por cliente", litrosMediaClienteTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiQuilos)
            {
                double quilosTotal = repositorioVisivel.Sum(x => x.Quilos);
                var descQuilos = _virtualDatabase.DescricaoTipoPlural(eTipo.Quilos);
                QuilosHeader = new ColunaTotal(descQuilos, quilosTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                PercentualQuilosHeader = new ColunaTotal($"% {descQuilos}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                double quilosMediaClienteTotal = quantidadeClientes == 0 ? 0 : quilosTotal / quantidadeClientes;
                QuilosMediaClienteHeader = new ColunaTotal($"Média de {descQuilos.ToLower()} por cliente", quilosMediaClienteTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiMetros)
            {
                double metrosTotal = repositorioVisivel.Sum(x => x.Metros);
                var descMetros = _virtualDatabase.DescricaoTipoPlural(eTipo.Metros);
                MetrosHeader = new ColunaTotal(descMetros, metrosTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
                PercentualMetrosHeader = new ColunaTotal($"% {descMetros}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                double metrosMediaClienteTotal = quantidadeClientes == 0 ? 0 : metrosTotal / quantidadeClientes;
                MetrosMediaClienteHeader = new ColunaTotal($"Média de {descMetros.ToLower()} por cliente", metrosMediaClienteTotal.FormatAsNumericWithDecimalPlaces(2), eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor1)
            {
                // Decimal sum and decimal division keep the money average exact to decimal
                // precision. For example, 100 over 3 clients gives 33.333…, before FormatAsMoney
                // rounds it for display.
                decimal valor1Total = repositorioVisivel.Sum(x => x.Valor1);
                var desc = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor1);
                Valor1Header = new ColunaTotal(desc, valor1Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor1PercentualHeader = new ColunaTotal($"% {desc}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                decimal valor1MediaClienteTotal = quantidadeClientes == 0 ? 0 : valor1Total / quantidadeClientes;
                Valor1MediaClienteHeader = new ColunaTotal($"Média de {desc.ToLower()} por cliente", valor1MediaClienteTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor2)
            {
                decimal valor2Total = repositorioVisivel.Sum(x => x.Valor2);
                var desc = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor2);
                Valor2Header = new ColunaTotal(desc, valor2Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor2PercentualHeader = new ColunaTotal($"% {desc}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                decimal valor2MediaClienteTotal = quantidadeClientes == 0 ? 0 : valor2Total / quantidadeClientes;
                Valor2MediaClienteHeader = new ColunaTotal($"Média de {desc.ToLower()} por cliente", valor2MediaClienteTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor3)
            {
                decimal valor3Total = repositorioVisivel.Sum(x => x.Valor3);
                var desc = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor3);
                Valor3Header = new ColunaTotal(desc, valor3Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor3PercentualHeader = new ColunaTotal($"% {desc}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                decimal valor3MediaClienteTotal = quantidadeClientes == 0 ? 0 : valor3Total / quantidadeClientes;
                Valor3MediaClienteHeader = new ColunaTotal($"Média de {desc.ToLower()} por cliente", valor3MediaClienteTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor4)
            {
                decimal valor4Total = repositorioVisivel.Sum(x => x.Valor4);
                var desc = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor4);
                Valor4Header = new ColunaTotal(desc, valor4Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor4PercentualHeader = new ColunaTotal($"% {desc}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                decimal valor4MediaClienteTotal = quantidadeClientes == 0 ? 0 : valor4Total / quantidadeClientes;
                Valor4MediaClienteHeader = new ColunaTotal($"Média de {desc.ToLower()} por cliente", valor4MediaClienteTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            if (_virtualDatabase.PossuiValor5)
            {
                decimal valor5Total = repositorioVisivel.Sum(x => x.Valor5);
                var desc = _virtualDatabase.DescricaoTipoPlural(eTipo.Valor5);
                Valor5Header = new ColunaTotal(desc, valor5Total.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                Valor5PercentualHeader = new ColunaTotal($"% {desc}", "100%", eEstiloTotalColuna.Percentual, eCorDestaque.Valor);
                decimal valor5MediaClienteTotal = quantidadeClientes == 0 ? 0 : valor5Total / quantidadeClientes;
                Valor5MediaClienteHeader = new ColunaTotal($"Média de {desc.ToLower()} por cliente", valor5MediaClienteTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            }

            PedidosHeader = new ColunaTotal("Pedidos", pedidosTotal.FormatAsNumeric(), eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            // Without a filter the header shows the whole (1f) instead of summing. With a filter
            // it adds the visible rows' own shares: rows at 0.25 and 0.15 give 0.4.
            var pedidosPercentualTotal = filtrado ? repositorioVisivel.Sum(r => r.PedidosPercentual) : 1f;
            PedidosPercentualHeader = new ColunaTotal("% Pedidos", pedidosPercentualTotal.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);

            // Margin uses the totals, not an average of row margins. If value or profitability is
            // unavailable, the corresponding total passed in is 0.
            var margemTotal = CalculadoraKPI.Margem(valorTotal, rentabilidadeTotal);
            MargemHeader = new ColunaTotal("Margem", margemTotal.FormatAsPercentage(), eEstiloTotalColuna.Percentual, eCorDestaque.KPI);

            // Average ticket is the value total against the order total; how a zero order count is
            // handled is left to CalculadoraKPI.
            var ticketMedioTotal = CalculadoraKPI.TicketMedio(valorTotal, pedidosTotal);
            TicketMedioHeader = new ColunaTotal("Ticket médio", ticketMedioTotal.FormatAsMoney(), eEstiloTotalColuna.Dinheiro, eCorDestaque.KPI);

            // This column has no computed total. It shows a dash and a tooltip explaining that the
            // column counts days between a client's first and last sale.
            TempoDeVidaHeader = new ColunaTotal("Tempo de vida (em dias)", "-", eEstiloTotalColuna.Texto, eCorDestaque.KPI, "Dias entre a primeira e última venda do cliente");
        }

        /// <summary>
        /// Empty because PermiteBusca is false, so no search terms should be sent to this report.
        /// </summary>
        public void Busca(string termo)
        {

        }

        public string GetCSVContent()
        {
            // The CSV comes from the grid itself, so it reflects the rows and columns currently
            // bound and shown.
            return dataGridStatus.GetCSVFromObject();
        }

        /// <summary>
        /// Full reload: it rebuilds every row from the database and then recomputes the visible
        /// subset and totals. UserControl_Loaded and AtualizaTiposSelecionadosAsync both call it.
        /// </summary>
        public async Task AtualizaAsync()
        {
            // Progress is reset before the loading flag is raised, so the indicator never starts
            // at the previous run's value.
            Progresso = 0;
            Carregando = true;
            // ToList runs inside Task.Run, so the whole row build happens off the UI thread. Lista
            // receives _progresso, whose reports come back to the UI thread.
            await Task.Run(() => _repositorio = RelatorioAtividadeClienteStatusList.Lista(_virtualDatabase, _tiposSelecionados, _tiposAtividades, _colunasPercentual, _progresso).ToList());
            // Runs only after _repositorio has been replaced, because the visible filter and the
            // filtrado check read it.
            await CarregaRelatorioAsync();
            Carregando = false;
            // Listeners are notified only after the loading flag is cleared and the totals are in
            // place.
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Converts the selected grid rows into client filters. Each row's Tipo selects the clients
        /// whose activity on the selected date has that type.
        /// </summary>
        private async void DataGridStatus_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Deferred query over SelectedItems. It is enumerated inside the Where below, once per
            // activity. With no selection it is empty and so is the filter list.
            var tiposSelecionados = dataGridStatus.SelectedItems.Cast<RelatorioAtividadeClienteStatusList>().Select(t => t.Tipo);

            // Activity is computed for all clients at the database's selected final date and
            // period, using the saved activity settings and the returns preference. Only
            // activities of the selected types are kept. They are then joined to clients by ID to
            // get the display name. The inner join drops any activity whose ElementoID has no
            // matching client.
            var filtros = AtividadeService.GetAtividadeNaData(new Model.Elemento.Cliente(_virtualDatabase),
                                                                 _virtualDatabase.DataFinalSelecionada,
                                                                 _virtualDatabase.PeriodoSelecionado,
                                                                 _virtualDatabase.PeriodoPermitido,
                                                                 ConfiguracoesAtividade.GetFromPreferences(),
                                                                 Preferencias.GetPreferencias().DesconsiderarDevolucoes)
                                                                .Where(c => tiposSelecionados.Contains(c.TipoAtividade))
                                                                .Join(_virtualDatabase.Clientes,
                                                                      atividade => atividade.ElementoID,
                                                                      cliente => cliente.ID,
                                                                      (atividade, cliente) => new Filtro(eTipo.Cliente, atividade.ElementoID, cliente.Nome));

            // ToList forces the whole query here, so the event receives a finished list.
            FiltrosSelecionadosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros.ToList()));
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            // Copies through the grid's own Copiar helper; the report adds no extra formatting.
            dataGridStatus.Copiar();
        }

        public async Task SaveExcelFile(string caminho)
        {
            // The table is built from RepositorioVisivel, so hidden rows are not written to the
            // file.
            await ExcelHelpers.SaveExcelFileAsync(dataGridStatus.ToDataTable(RepositorioVisivel), caminho);
        }

        /// <summary>
        /// Replaces the type selection and the descriptor list, then reloads. Both fields must be
        /// assigned before AtualizaAsync, because the row builder reads them.
        /// </summary>
        public async Task AtualizaTiposSelecionadosAsync(Model.eTipoAtividade[] tiposSelecionados, List<Model.IElementoTipoAtividade> tiposAtividades)
        {
            _tiposSelecionados = tiposSelecionados;
            // Same cast as the constructor: each element must be an ElementoTipoAtividade.
            _tiposAtividades = tiposAtividades.Cast<Model.ElementoTipoAtividade>().ToList();
            await AtualizaAsync();
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so each setter can call this with
        /// no argument.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
}
