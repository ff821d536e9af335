using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using PropertyChanged;

namespace ValraRen.Views.Modulos.Acompanhamento.Controls.MaioresPedidos
{
    public partial class MaioresPedidosControl : UserControl, INotifyPropertyChanged
    {
        #region Propriedades DependencyProperty

        /// <summary>
        /// No metadata is given, so the default is null and there is no change callback.
        /// </summary>
        public static readonly DependencyProperty MaioresPedidosProperty =
            DependencyProperty.Register(nameof(MaioresPedidos), typeof(IEnumerable<PedidoItemRanking>),
                typeof(MaioresPedidosControl));

        /// <summary>
        /// Lista de maiores pedidos a serem exibidos na tela.
        /// </summary>
        public IEnumerable<PedidoItemRanking> MaioresPedidos
        {
            get { return (IEnumerable<PedidoItemRanking>)GetValue(MaioresPedidosProperty); }
            set
            {
                // An equal value is ignored, so a repeated assignment raises no PropertyChanged.
                // Bindings and styles call SetValue directly, bypassing this setter and its event.
                if (Equals(MaioresPedidos, value))
                    return;

                SetValue(MaioresPedidosProperty, value);
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(MaioresPedidos)));
            }
        }

        #endregion

        #region Construtor

        /// <summary>
        /// Constrói nova instância de <see cref="MaioresPedidosControl"/>.
        /// </summary>
        public MaioresPedidosControl ()
        {
            InitializeComponent();
        }

        #endregion

        #region Eventos

        /// <summary>
        /// Evento disparado quando um <see cref="PedidoItemRanking"/> for clicado na tela.
        /// </summary>
        public event EventHandler<PedidoClicadoEventArgs> PedidoSelecionado;

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }

        #endregion

        #region Botões

        /// <summary>
        /// Abre o resumo de venda de acordo com a nota do <see cref="PedidoItemRanking"/> clicado.
        /// </summary>
        private void BotaoMaiorPedido_Click (object sender, RoutedEventArgs e)
        {
            // Only a Button whose Tag holds a PedidoItemRanking counts; any other sender or Tag
            // returns without raising the event.
            if ((sender as Button)?.Tag is not PedidoItemRanking rankingSelecionado)
                return;

            // Listeners receive only the sale ID and the note, not the ranking item.
            PedidoSelecionado?.Invoke(this, new PedidoClicadoEventArgs(rankingSelecionado.VendaID, rankingSelecionado.Nota));
        }

        #endregion
    }
}
