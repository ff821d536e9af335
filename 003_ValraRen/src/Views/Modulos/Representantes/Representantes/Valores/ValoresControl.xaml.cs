/*
 * A WPF user control that works out a representative's sales figures from its Options and exposes
 * them as change-notifying properties for binding. Assigning Options runs one recomputation that
 * fills every figure from the sales and product-sale collections. Each property setter raises
 * PropertyChanged only when the value really changes. Clicking the orders button raises
 * AbrirRelatorio so a listener can open the sales report filtered by order.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using Cyreren.Helpers;
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Representantes.Representantes.Valores
{
    /// <summary>
    /// Lógica interna para ValoresControl
    /// </summary>
    public partial class ValoresControl : UserControl, INotifyPropertyChanged
    {
        public ControleOptions Options
        {
            get => (ControleOptions)GetValue(OptionsProperty);
            set => SetValue(OptionsProperty, value);
        }
        /// <summary>
        /// Registered with a change callback, so each new Options value triggers a full
        /// recomputation of the displayed figures.
        /// </summary>
        public static readonly DependencyProperty OptionsProperty =
            DependencyProperty.Register(
                nameof(Options),
                typeof(ControleOptions),
                typeof(ValoresControl),
                new FrameworkPropertyMetadata(null, OnOptionsChanged));

        /// <summary>
        /// WPF property callbacks must be static, so this forwards to the instance method on the
        /// control whose property changed.
        /// </summary>
        private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as ValoresControl)?.OnOptionsChanged();
        }

        public string PrimeiraVendaText
        {
            get => _primeiraVendaText;
            private set
            {
                // Ordinal comparison skips the notification when the text is identical, avoiding
                // redundant binding refreshes.
                if (string.Equals(_primeiraVendaText, value, StringComparison.Ordinal))
                    return;
                _primeiraVendaText = value;
                OnPropertyChanged();
            }
        }
        private string _primeiraVendaText = string.Empty;

        public decimal ValorTotal
        {
            get => _valortotal;
            private set
            {
                if (decimal.Equals(_valortotal, value))
                    return;
                _valortotal = value;
                OnPropertyChanged();
            }
        }
        private decimal _valortotal;


        public decimal Rentabilidade
        {
            get => _rentabilidade;
            private set
            {
                if (decimal.Equals(_rentabilidade, value))
                    return;
                _rentabilidade = value;
                OnPropertyChanged();
            }
        }
        private decimal _rentabilidade;

        public decimal TicketMedio
        {
            get => _ticket;
            private set
            {
                if (decimal.Equals(_ticket, value))
                    return;
                _ticket = value;
                OnPropertyChanged();
            }
        }
        private decimal _ticket;

        public int Pedidos
        {
            get => _pedidos;
            private set
            {
                if (_pedidos == value)
                    return;
                _pedidos = value;
                OnPropertyChanged();
            }
        }
        private int _pedidos;

        public decimal MediaMensal
        {
            get => _mediaMensal;
            private set
            {
                if (decimal.Equals(_mediaMensal, value))
                    return;
                _mediaMensal = value;
                OnPropertyChanged();
            }
        }
        private decimal _mediaMensal;

        public event EventHandler<AbrirRelatorioEventArgs> AbrirRelatorio;

        public event PropertyChangedEventHandler PropertyChanged;

        public ValoresControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so setters can call this with no
        /// argument.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }

        private void OnOptionsChanged()
        {
            // Clearing Options leaves the previously computed figures on screen rather than
            // resetting them.
            if (Options == null)
                return;

            // VendasDoRepresentante must hold at least one sale, since Min and Max over an empty
            // sequence of non-nullable DateOnly throw.
            var primeiraVenda = Options.VendasDoRepresentante.Min(x => x.Emissao);
            var ultimaVenda = Options.VendasDoRepresentante.Max(x => x.Emissao);
            PrimeiraVendaText = GetTextoPrimeiraVenda(primeiraVenda);
            ValorTotal = Options.VendasProdutosDoRepresentante.Sum(x => x.Valor);
            // Uses ValorTotal as just assigned, so the total must be set before this line.
            MediaMensal = CalculadoraKPI.MediaPorMes(ValorTotal, primeiraVenda, ultimaVenda);
            Rentabilidade = Options.VendasProdutosDoRepresentante.Sum(x => x.Rentabilidade);
            Pedidos = Options.VendasDoRepresentante.Count;
            // Depends on both ValorTotal and Pedidos having been updated above; moving it earlier
            // would compute the ticket from stale values.
            TicketMedio = CalculadoraKPI.TicketMedio(ValorTotal, Pedidos);
        }

        private string GetTextoPrimeiraVenda(DateOnly dataPrimeiraVenda)
        {
            // NuncaExibirHoras is set to true before asking for the elapsed-time description of
            // the first sale date.
            DateTimeHelpers.GetEllapsedTimeDescriptionOptions opcoes = new DateTimeHelpers.GetEllapsedTimeDescriptionOptions
            {
                NuncaExibirHoras = true
            };
            var ellapsedTime =
                DateTimeHelpers.GetEllapsedTimeDescription(dataPrimeiraVenda, opcoes).ToLower();
            // The date part uses the current culture's date separator, e.g. 5 March 2021 shows as
            // (05/03/2021) under a slash-separated culture.
            return $"Primeira venda {ellapsedTime} ({dataPrimeiraVenda:dd/MM/yyyy})";
        }

        private void Pedidos_Click(object sender, RoutedEventArgs e)
        {
            // Report settings are built with the Pedido selection type; if no handler is attached
            // to AbrirRelatorio, the click does nothing.
            ConfiguracoesRelatorioVendas configuracoes = new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Pedido);
            AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.RelatorioVendas, configuracoes));
        }
    }
}
