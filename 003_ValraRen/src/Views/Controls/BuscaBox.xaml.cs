/*
 * A search box whose text is exposed through a dependency property that is bound two-way, and
 * which raises BuscaAtualizada after a pause in typing. Every change of Valor goes through
 * OnValorPropertyChanged. That method notifies the properties that depend on the text and calls
 * OnValorChanged, which restarts a DispatcherTimer. When the timer ticks, it reports only if the
 * trimmed text differs from the last text reported, and then records the new text in
 * _textoAnterior. Escape clears text that is not blank and raises BuscaFechada only when the box
 * is already blank. Hiding the control can clear it, and showing it can move focus to the inner
 * text box a moment later.
 */
#region

using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using Serilog;

#endregion

namespace ValraRen.Views.Controls;

/// <summary>
/// <para>
/// Actualize o texto da busca
/// </para>
/// <para>
/// <code>
/// &lt;controls:BuscaBox
///       Valor="{Binding TextoBusca}"
///       Placeholder="Pesquisar..."
///       DelayDigitacao="True"
///       LimpaControleAoEsconder="True" /&gt;
/// </code>
/// </para>
/// </summary>
public partial class BuscaBox: INotifyPropertyChanged
{
   /// <summary>
   /// Raised from the timer tick, only when the trimmed text differs from the text last reported.
   /// </summary>
   public event EventHandler BuscaAtualizada;

   /// <summary>
   /// Raised by Escape only when the text is already empty or whitespace.
   /// </summary>
   public event EventHandler BuscaFechada;

   public event PropertyChangedEventHandler PropertyChanged;

   /// <summary>
   /// Defaults to true, so showing the control moves focus into the text box unless this is set to
   /// false.
   /// </summary>
   public static readonly DependencyProperty FocoAoExibirProperty = DependencyProperty.Register(nameof(FocoAoExibir), typeof(bool), typeof(BuscaBox), new FrameworkPropertyMetadata(true));

   /// <summary>
   /// Binds two-way by default, so typing reaches the bound source without Mode=TwoWay.
   /// </summary>
   public static readonly DependencyProperty ValorProperty = DependencyProperty.Register(nameof(Valor), typeof(string), typeof(BuscaBox), new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValorPropertyChanged));

   public bool LimpaControleAoEsconder
   {
      get => limpaControleAoEsconder;
      set
      {
         if (limpaControleAoEsconder == value)
            return;

         limpaControleAoEsconder = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(LimpaControleAoEsconder)));
      }
   }

   public bool FocoAoExibir
   {
      get => (bool)GetValue(FocoAoExibirProperty);
      set => SetValue(FocoAoExibirProperty, value);
   }

   #region Propriedades

   /// <summary>
   /// Parâmetro de busca
   /// </summary>
   public string Valor
   {
      get => (string)GetValue(ValorProperty);
      set => SetValue(ValorProperty, value);
   }

   /// <summary>
   /// Copies the new text to the private field, notifies PossuiTexto because it is derived from
   /// Valor, and restarts the debounce timer before Valor itself is notified.
   /// </summary>
   private static void OnValorPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
   {
      var busca = (BuscaBox)d;
      busca.valor = (string)e.NewValue;
      busca.OnPropertyChanged(new PropertyChangedEventArgs(nameof(PossuiTexto)));
      busca.OnValorChanged();
      busca.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Valor)));
   }

   /// <summary>
   /// Retorna se o controle possui texto inserido.
   /// </summary>
   public bool PossuiTexto => !string.IsNullOrEmpty(Valor);

   /// <summary>
   /// Determina um texto placeholder
   /// </summary>
   public string Placeholder
   {
      get => placeholder;
      set
      {
         if (string.Equals(placeholder, value, StringComparison.Ordinal))
            return;

         placeholder = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(Placeholder)));
      }
   }

   /// <summary>
   /// Determina se deve atualizar a digitação automaticamente
   /// </summary>
   public bool DelayDigitacao
   {
      get => atualizaDigitacao;
      set
      {
         if (atualizaDigitacao == value)
            return;

         atualizaDigitacao = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(DelayDigitacao)));
      }
   }
   #endregion

   /// <summary>
   /// Delay de digitação
   /// </summary>
   private readonly DispatcherTimer _timerPesquisa;
   /// <summary>
   /// The last text for which BuscaAtualizada was raised. Because it starts empty, typing "a"
   /// reports, while whitespace-only input trims to empty and does not.
   /// </summary>
   private string? _textoAnterior = "";
   private string valor = string.Empty;

   private string placeholder = "Pesquisar...";
   private bool atualizaDigitacao = true;
   private bool limpaControleAoEsconder;

   public BuscaBox()
   {
      InitializeComponent();

      // DelayDigitacao still holds its default true here, because XAML attributes are applied
      // after the constructor. OnValorChanged replaces this interval on every change.
      _timerPesquisa = new DispatcherTimer
      {
         Interval = TimeSpan.FromMilliseconds(DelayDigitacao ? 500 : 0)
      };

      _timerPesquisa.Tick += (_, __) =>
      {
         try
         {
            // Stopping first makes each tick fire once; the timer only runs again when
            // OnValorChanged restarts it.
            _timerPesquisa.Stop();

            if (Valor is null)
               return;

            // The comparison uses trimmed text. Going from "abc" to "abc " raises nothing and
            // leaves _textoAnterior as "abc".
            if (_textoAnterior.Trim() != Valor.Trim())
            {
               BuscaAtualizada?.Invoke(this, new EventArgs());
               _textoAnterior = Valor;
            }
         }
         catch (Exception ex)
         {
            Log.Error(ex, "[Busca]: Erro ao buscar");
         }
      };
   }

   /// <summary>
   /// When hidden, the control clears itself if LimpaControleAoEsconder is set; when shown with
   /// FocoAoExibir, it schedules focus.
   /// </summary>
   private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
   {
      if (!(bool)e.NewValue)
      {
         if (LimpaControleAoEsconder)
            Limpar();

         return;
      }

      if (!FocoAoExibir)
         return;

      if (sender is not BuscaBox buscaControl)
         return;

      // The continuation runs on the captured UI scheduler, so focus is requested on the
      // dispatcher thread 50 ms after the control becomes visible.
      var agendadorUi = TaskScheduler.FromCurrentSynchronizationContext();

      Task.Delay(50).ContinueWith(_ => buscaControl.Focus(), agendadorUi);
   }

   /// <summary>
   /// Hides the inherited Focus and sends focus to the inner Texto box for callers that hold a
   /// BuscaBox reference.
   /// </summary>
   public void Focus() => Texto.Focus();

   /// <summary>
   /// Goes through OnValorPropertyChanged. Since GetIntervalo returns 0 for empty text, a tick
   /// follows at once and reports if the previous text was not blank.
   /// </summary>
   public void Limpar() => Valor = "";

   /// <summary>
   /// Text that is not blank is selected so that typing replaces it; whitespace-only text is reset
   /// to empty.
   /// </summary>
   private void Texto_GotFocus(object sender, RoutedEventArgs e)
   {
      if (!string.IsNullOrWhiteSpace(Valor))
      {
         Texto.SelectAll();
         return;
      }

      Limpar();
   }

   private void Texto_KeyDown(object sender, KeyEventArgs e)
   {
      if (e.Key != Key.Escape)
         return;

      if (!string.IsNullOrWhiteSpace(Valor))
      {
         Limpar();
         return;
      }

      BuscaFechada?.Invoke(this, EventArgs.Empty);
   }

   /// <summary>
   /// Atualiza o delay na pesquisa, caso ela esteja sendo feita no enquanto que a pessoa está digitando
   /// </summary>
   private int GetIntervalo(string texto)
   {
      if (string.IsNullOrEmpty(texto))
         return 0;

      if (!DelayDigitacao)
         return 0;

      return 500;
   }

   /// <summary>
   /// Atualiza o delay na pesquisa, caso ela esteja sendo feita no enquanto que a pessoa está digitando
   /// </summary>
   public void OnValorChanged()
   {
      // The null check covers calls made before the constructor creates the timer. Text equal,
      // untrimmed, to the last reported value does not restart the timer.
      if (_timerPesquisa != null && _textoAnterior != Valor)
      {
         _timerPesquisa.Stop();
         _timerPesquisa.Interval = TimeSpan.FromMilliseconds(GetIntervalo(Valor));
         _timerPesquisa.Start();
      }
   }

   /// <summary>
   /// Each load resets the text, and through the default two-way binding the empty string is pushed
   /// to the bound source.
   /// </summary>
   private void UserControl_Loaded(object sender, RoutedEventArgs e) => Valor = "";

   private void LimparBusca_Click(object sender, MouseButtonEventArgs e)=> Limpar();

   protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs) => PropertyChanged?.Invoke(this, eventArgs);
}
