/*
 * Implements a search box that turns edits of Valor into BuscaAtualizada events through a
 * DispatcherTimer. OnValorChanged restarts the timer when the text differs from the last raised
 * text, and the tick raises the event only if the trimmed text changed. The
 * QuantidadeResultadosEncontrados dependency property has a change callback that rebuilds the
 * result-count caption. The focus and Escape handlers replace blank text with an empty string.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;

namespace Cyreren.Integrador.Controls
{
    public class BuscaAtualizadaEventArgs : EventArgs
    {
        public BuscaAtualizadaEventArgs(string texto)
        {
            Texto = texto;
        }

        public string Texto { get; set; }
    }

    /// <summary>
    /// Interaction logic for BuscaBox.xaml
    /// </summary>
    public partial class BuscaBox : UserControl, INotifyPropertyChanged
    {
        private const int PERIODO = 0;
        /// <summary>
        /// Shared by OnValorChanged, which restarts it, and by its own Tick handler, which stops it
        /// first so each restart raises at most one event.
        /// </summary>
        private DispatcherTimer _timerPesquisa;

        #region Properties
        public bool PossuiTexto
        {
            get => !String.IsNullOrWhiteSpace(Valor);
        }

        public string Valor { get; set; }

        public int QuantidadeResultadosEncontrados
        {
            get { return (int)GetValue(QuantidadeResultadosEncontradosProperty); }
            set { SetValue(QuantidadeResultadosEncontradosProperty, value); }
        }

        /// <summary>
        /// WPF runs the callback only on a real value change, so while the count stays at its
        /// default 0, DescricaoQuantidadeEncontrada stays null rather than an empty string.
        /// </summary>
        public static readonly DependencyProperty QuantidadeResultadosEncontradosProperty =
            DependencyProperty.Register("QuantidadeResultadosEncontrados", typeof(int), typeof(BuscaBox), new FrameworkPropertyMetadata(default(int), FrameworkPropertyMetadataOptions.None, OnQuantidadeResultadosEncontradosChanged));

        public string DescricaoQuantidadeEncontrada { get; private set; }
        #endregion

        #region DependenceyProperty Methods

        private static void OnQuantidadeResultadosEncontradosChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            if (!(dependencyObject is BuscaBox buscaBox))
                return;

            buscaBox.DescricaoQuantidadeEncontrada = buscaBox.GetDescricaoQuantidadeEncontrada(buscaBox.QuantidadeResultadosEncontrados);
        }
        #endregion

        #region Events
        public event EventHandler<BuscaAtualizadaEventArgs> BuscaAtualizada;

        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region Events Methods
        public void OnValorChanged()
        {
            // Compares untrimmed text, while the tick compares trimmed text: going from "abc" to
            // "abc " restarts the timer, but the tick then raises nothing.
            if (_timerPesquisa != null && _textoAnterior != Valor)
            {
                _timerPesquisa.Stop();
                // Stopping before starting resets the countdown, so several edits made before a
                // tick collapse into one tick.
                _timerPesquisa.Interval = new TimeSpan(0, 0, 0, 0, GetIntervalo(Valor));
                _timerPesquisa.Start();
            }
        }

        #endregion

        /// <summary>
        /// Holds the last Valor sent with BuscaAtualizada, untrimmed. It starts empty, so an empty
        /// or whitespace-only first Valor never raises the event.
        /// </summary>
        string _textoAnterior = "";

        public BuscaBox()
        {
            InitializeComponent();

            _timerPesquisa = new DispatcherTimer();
            _timerPesquisa.Interval = new TimeSpan(0, 0, 0, 0, PERIODO);
            _timerPesquisa.Tick += new EventHandler((object eSender, EventArgs eArgs) =>
            {
                _timerPesquisa.Stop();

                // A null Valor stops the timer without raising the event or updating
                // _textoAnterior.
                if (Valor == null)
                    return;

                if (_textoAnterior.Trim() != Valor.Trim())
                {
                    BuscaAtualizada?.Invoke(this, new BuscaAtualizadaEventArgs(Valor));
                    _textoAnterior = Valor;
                }
            });
        }

        /// <summary>
        /// Hides UIElement.Focus rather than overriding it, so a call through a UIElement or
        /// Control reference focuses the control itself, not the Texto element.
        /// </summary>
        new public void Focus()
        {
            Texto.Focus();
        }

        public void Limpar()
        {
            Valor = "";
        }

        private void Texto_GotFocus(object sender, RoutedEventArgs e)
        {
            // PossuiTexto treats whitespace-only text as empty, so such text is replaced by an
            // empty string instead of being selected.
            if (PossuiTexto)
                Texto.SelectAll();
            else
                Limpar();
        }

        private void Texto_LostFocus(object sender, RoutedEventArgs e)
        {
            if (!PossuiTexto)
                Limpar();
        }

        private void Texto_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
                Limpar();
        }

        private int GetIntervalo(string texto)
        {
            // Both branches yield 0 ms while PERIODO is 0, so a restarted timer ticks as soon as
            // the dispatcher gets to it.
            if (String.IsNullOrEmpty(texto))
                return 0;
            else
                return PERIODO;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Valor = "";
        }

        private string GetDescricaoQuantidadeEncontrada(int quantidade)
        {
            // For example, 0 gives an empty caption, 1 gives "1 resultado" and 7 gives "7
            // resultados"; negative counts fall to the plural branch.
            if (quantidade == 0)
            {
                return "";
            }
            else if (quantidade == 1)
            {
                return "1 resultado";
            }
            else
            {
                return $"{quantidade} resultados";
            }
        }
    }
}
