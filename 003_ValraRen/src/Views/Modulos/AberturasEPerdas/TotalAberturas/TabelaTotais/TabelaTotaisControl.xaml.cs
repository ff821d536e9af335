/*
 * Builds a table of clients opened per entity, with retention counts and rates, plus summary
 * header cells, from the map in Parametros. Assigning Parametros runs Atualiza through the
 * dependency property callback. Atualiza fills Lista, QuantidadeMaxima and five ColunaTotal
 * properties, and each of them raises PropertyChanged so bindings refresh.
 * ClassificaClienteEntreNovoEFidelizadoOuPerdido decides each client's status against today's
 * date, and TaxaFidelizacao reuses it for the pooled average. Selecting grid rows raises
 * ClientesSelecionadosChanged with the client IDs of the selected rows.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Model;
using ValraRen.Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaTotais;
using Cyreren.Helpers.Extensions;

namespace Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaTotais {
    public partial class TabelaTotaisControl : UserControl, INotifyPropertyChanged {
        /// <summary>
        /// Default is null. WPF calls OnParametrosChanged only when the value actually changes, so
        /// assigning the same instance again does not recompute the table.
        /// </summary>
        public static readonly DependencyProperty ParametrosProperty = DependencyProperty.Register(
            nameof(Parametros), typeof(TabelaTotaisParams), typeof(TabelaTotaisControl),
            new FrameworkPropertyMetadata(null, OnParametrosChanged));

        public TabelaTotaisParams Parametros {
            get => (TabelaTotaisParams)GetValue(ParametrosProperty);
            set => SetValue(ParametrosProperty, value);
        }

        /// <summary>
        /// The null-conditional call skips any sender that is not a TabelaTotaisControl.
        /// </summary>
        private static void OnParametrosChanged(
            DependencyObject dependencyObject,
            DependencyPropertyChangedEventArgs e) {
            (dependencyObject as TabelaTotaisControl)?.Atualiza();
        }

        public TabelaTotaisControl() {
            InitializeComponent();
        }

        private void Atualiza() {
            // With no parameters the method returns early, and the previous Lista and columns stay
            // as they were.
            if (Parametros == null)
                return;

            int mesesParaSeTornarInativo = Parametros.MesesFidelizacao;
            // The grand total counts every client entry across all entities and is the denominator
            // of each row's PercentualDoTotal. For example, 5 of 20 entries gives 0.25.
            int total =
            Parametros.EntidadesAberturas.Sum(x => x.Value.Length);

            Lista =
                Parametros.EntidadesAberturas
                    .Select(
                        x => {
                            ClientePrimeiraUltimaVenda[] clientesVendas = x.Value;

                            // Each client is classified twice, once per count, and each
                            // classification reads today's date again.
                            int clientesFidelizados =
                            clientesVendas.Count(cliente => ClassificaClienteEntreNovoEFidelizadoOuPerdido(
                                cliente, mesesParaSeTornarInativo) ==
                                                            Fidelizacao.Fidelizado);

                            int clientesNaoFidelizados =
                            clientesVendas.Count(cliente => ClassificaClienteEntreNovoEFidelizadoOuPerdido(
                                cliente, mesesParaSeTornarInativo) ==
                                                            Fidelizacao.NaoFidelizado);

                            // A row's TaxaFidelizacao leaves Novo clients out of the denominator.
                            // For example, 3 fidelizados, 1 não fidelizado and 2 novos give 3 / 4
                            // = 0.75. When no client is decided yet, the rate is 0 instead of a
                            // division by zero.
                            return new ListaItem {
                                EntidadeID = x.Key.ID,
                                EntidadeNome = x.Key.Nome,
                                ClientesAbertos = x.Value.Length,
                                PercentualDoTotal = Convert.ToSingle(x.Value.Length) / total,
                                ClientesFidelizados = clientesFidelizados,
                                TaxaFidelizacao =
                                (clientesFidelizados == 0 && clientesNaoFidelizados == 0) ?
                                    0 :
                                    Convert.ToSingle(clientesFidelizados) /
                                    (clientesFidelizados + clientesNaoFidelizados),
                                ClientesAbertosIDs =
                                x.Value
                                    .Select(y => y.Cliente.ID)
                                    .ToArray()
                            };
                        })
                    .OrderByDescending(x => x.ClientesAbertos)
                    .ToList();

            // Max throws on an empty sequence, so an empty list maps to 0. The value is the
            // largest row count.
            QuantidadeMaxima =
            Lista.Count == 0 ? 0 : Lista.Max(x => x.ClientesAbertos);

            int clientesAbertos =
            total;

            int clientesFidelizados =
                Lista.Sum(x => x.ClientesFidelizados);

            int quantidadeEntidades =
                Parametros.EntidadesAberturas.Count;

            // The average pools all clients rather than averaging the row rates, so larger
            // entities weigh more. For example, A with 1/1 and B with 1/3 give 2/4 = 0.5, not
            // 0.667.
            float taxaMedia =
                TaxaFidelizacao(
                    Parametros.EntidadesAberturas.SelectMany(x => x.Value),
                    mesesParaSeTornarInativo);

            // The header shows the singular element name. The total reads "1 x" for a single
            // entity and uses the lowercased plural name otherwise.
            ColunaEntidade = new ColunaTotal(
                Parametros.Elemento.NomeSingular,
                quantidadeEntidades == 1 ?
                    $"1 {Parametros.Elemento.NomeSingular.ToLower()}" :
                    $"{quantidadeEntidades} {Parametros.Elemento.NomePlural.ToLower()}",
                eEstiloTotalColuna.Texto,
                eCorDestaque.Neutro);

            ColunaClientesAbertos = new ColunaTotal(
                "Clientes abertos",
                clientesAbertos.ToString("N0"),
                eEstiloTotalColuna.Numerico,
                eCorDestaque.Valor,
                $"Quantidade total de clientes abertos por cada {Parametros.Elemento.NomeSingular}");

            // No meaningful total exists for a share of the total, so the cell shows a dash.
            ColunaPercentual = new ColunaTotal(
                "% do total",
                "-",
                eEstiloTotalColuna.Texto,
                eCorDestaque.KPI);

            ColunaClientesFidelizados = new ColunaTotal(
                "Clientes fidelizados",
                clientesFidelizados.ToString("N0"),
                eEstiloTotalColuna.Numerico,
                eCorDestaque.Valor,
                $"Clientes que compraram por pelo menos {Parametros.MesesFidelizacao} meses.",
                "A fidelização ajuda a entender a qualidade dos clientes abertos. Um cliente que comprou apenas uma vez, ou por um curto período de tempo e depois deixou de comprar, pode ser considerado um cliente de baixa qualidade.");

            // P1 formats with one decimal, for example 0.756 becomes "Média: 75.6%" (the separator
            // depends on the current culture).
            ColunaTaxaFidelizacao = new ColunaTotal(
                "Taxa de fidelização",
                $"Média: {taxaMedia:P1}",
                eEstiloTotalColuna.Texto,
                eCorDestaque.KPI,
                $"Percentual de clientes abertos que compraram por mais de {Parametros.MesesFidelizacao} meses.");
        }

        /// <summary>
        /// Enumerates clientesVendas twice, once per count, so the sequence must be safe to
        /// enumerate more than once. Returns 0 when it is empty or holds only Novo clients.
        /// </summary>
        internal static float TaxaFidelizacao(IEnumerable<ClientePrimeiraUltimaVenda> clientesVendas,
            int mesesParaSeTornarInativo) {
            int clientesFidelizados =
                clientesVendas.Count(cliente => ClassificaClienteEntreNovoEFidelizadoOuPerdido(
                    cliente, mesesParaSeTornarInativo) ==
                                                Fidelizacao.Fidelizado);

            int clientesNaoFidelizados =
            clientesVendas.Count(cliente => ClassificaClienteEntreNovoEFidelizadoOuPerdido(
                cliente, mesesParaSeTornarInativo) ==
                                            Fidelizacao.NaoFidelizado);

            return (clientesFidelizados == 0 && clientesNaoFidelizados == 0) ?
                0 :
                Convert.ToSingle(clientesFidelizados) / (clientesFidelizados + clientesNaoFidelizados);
        }

        /// <summary>
        /// Let N be mesesParaSeTornarInativo, here 6, with the first sale in month 0. A last sale
        /// in month 7 is on or after the month-6 limit, so the client is Fidelizado. A last sale in
        /// month 3 with today in month 8 gives a second limit of month 9, which is later than
        /// today, so the client is still Novo. With today in month 10, the client is NaoFidelizado.
        /// </summary>
        internal static Fidelizacao ClassificaClienteEntreNovoEFidelizadoOuPerdido(
            ClientePrimeiraUltimaVenda clienteVendas,
            int mesesParaSeTornarInativo) {
            DateOnly dataLimitePrimeiraVenda =
            clienteVendas.PrimeiraVenda.Emissao.AddMonths(mesesParaSeTornarInativo);

            DateOnly hoje =
                DateTime.Today.ToDateOnly();

            // If the observation window has not closed yet, the client cannot be judged and counts
            // as Novo.
            if (dataLimitePrimeiraVenda > hoje)
                return Fidelizacao.Novo;

            if (dataLimitePrimeiraVenda <= clienteVendas.UltimaVenda.Emissao)
                return Fidelizacao.Fidelizado;

            DateOnly dataLimiteUltimaVenda =
                clienteVendas.UltimaVenda.Emissao.AddMonths(mesesParaSeTornarInativo);

            // A client who bought recently enough is not yet lost, so they stay Novo.
            if (dataLimiteUltimaVenda > hoje)
                return Fidelizacao.Novo;

            return Fidelizacao.NaoFidelizado;
        }

        /// <summary>
        /// The null! initialisers only silence the nullable warnings. These fields stay null until
        /// Atualiza runs with non-null Parametros.
        /// </summary>
        private List<ListaItem> _lista = null!;
        private ColunaTotal _colunaEntidade = null!;
        private ColunaTotal _colunaClientesAbertos = null!;
        private ColunaTotal _colunaPercentual = null!;
        private ColunaTotal _colunaClientesFidelizados = null!;
        private ColunaTotal _colunaTaxaFidelizacao = null!;
        private int _quantidadeMaxima;

        /// <summary>
        /// List does not override Equals, so this is a reference comparison. Every Atualiza builds
        /// a new list and therefore always raises PropertyChanged.
        /// </summary>
        public List<ListaItem> Lista {
            get => _lista;

            private set {
                if (Equals(_lista, value))
                    return;

                _lista = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ColunaEntidade {
            get => _colunaEntidade;

            private set {
                if (Equals(_colunaEntidade, value))
                    return;

                _colunaEntidade = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ColunaClientesAbertos {
            get => _colunaClientesAbertos;

            private set {
                if (Equals(_colunaClientesAbertos, value))
                    return;

                _colunaClientesAbertos = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ColunaPercentual {
            get => _colunaPercentual;

            private set {
                if (Equals(_colunaPercentual, value))
                    return;

                _colunaPercentual = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ColunaClientesFidelizados {
            get => _colunaClientesFidelizados;

            private set {
                if (Equals(_colunaClientesFidelizados, value))
                    return;

                _colunaClientesFidelizados = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ColunaTaxaFidelizacao {
            get => _colunaTaxaFidelizacao;

            private set {
                if (Equals(_colunaTaxaFidelizacao, value))
                    return;

                _colunaTaxaFidelizacao = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// This is a value comparison, so recomputing the same maximum raises no notification.
        /// </summary>
        public int QuantidadeMaxima {
            get => _quantidadeMaxima;

            private set {
                if (_quantidadeMaxima == value)
                    return;

                _quantidadeMaxima = value;
                OnPropertyChanged();
            }
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// Raised from DataGrid_SelectionChanged with the client IDs of every selected row.
        /// </summary>
        public event EventHandler<ClientesSelecionadosEventArgs>? ClientesSelecionadosChanged;

        /// <summary>
        /// CallerMemberName fills in the name of the calling property setter, so the setters pass
        /// no argument.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null) {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Recomputes everything from the current Parametros.
        /// </summary>
        void VirtualDatabase_BancoAtualizado(object sender, EventArgs e) {
            Atualiza();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e) {
        }

        /// <summary>
        /// The handler also fires when the selection becomes empty. In that case the event carries
        /// an empty array.
        /// </summary>
        private void DataGrid_SelectionChanged(
            object sender,
            SelectionChangedEventArgs e) {
            if (sender is not DataGrid dg)
                return;

            // Cast is lazy and never returns null. A selected item that is not a ListaItem throws
            // InvalidCastException when the items are enumerated.
            IEnumerable<ListaItem>? itens =
                dg.SelectedItems.Cast<ListaItem>();

            if (itens == null)
                return;

            // IDs from all selected rows are concatenated and keep their duplicates, so a client
            // listed under two selected entities appears twice.
            ClientesSelecionadosChanged?.Invoke(this, new ClientesSelecionadosEventArgs(
                itens.SelectMany(x => x.ClientesAbertosIDs).ToArray()));
        }
    }
}
