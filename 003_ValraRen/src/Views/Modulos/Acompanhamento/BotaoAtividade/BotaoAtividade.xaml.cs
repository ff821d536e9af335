/*
 * A Button subclass that holds four bindable values (a Tipo, a count, an image and a link flag) as
 * WPF dependency properties, so markup can set, bind, style or trigger on them. Each property is a
 * static registration plus a CLR wrapper over GetValue/SetValue, with a default value and no
 * change callback.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using PropertyChanged;

namespace ValraRen.Views.Modulos.Acompanhamento.BotaoAtividade
{
    /// <summary>
    /// Lógica interna para BotaoAtividade.xaml
    /// </summary>
    public partial class BotaoAtividade : Button, INotifyPropertyChanged
    {
        #region Propriedades DependencyProperty

        /// <summary>
        /// Registered with only a default value, the enum's zero value, and no change callback, so
        /// setting Tipo has no effect in code; any visual reaction has to come from bindings or
        /// triggers that read it.
        /// </summary>
        public static readonly DependencyProperty TipoProperty = DependencyProperty.Register(nameof(Tipo), typeof(TipoNovidade), typeof(BotaoAtividade),
            new FrameworkPropertyMetadata(default(TipoNovidade)));

        /// <summary>
        /// Tipo de informação relacionado ao botão.
        /// </summary>
        public TipoNovidade Tipo
        {
            // WPF bindings and styles call GetValue/SetValue directly and bypass these wrappers,
            // so logic added to a getter or setter would not run for bound values.
            get { return (TipoNovidade)GetValue(TipoProperty); }
            set { SetValue(TipoProperty, value); }
        }

        /// <summary>
        /// Defaults to 0.0 and has no coercion or validation, so negative or fractional counts are
        /// stored as given.
        /// </summary>
        public static readonly DependencyProperty QuantidadeProperty = DependencyProperty.Register(nameof(Quantidade), typeof(double), typeof(BotaoAtividade),
            new FrameworkPropertyMetadata(default(double)));

        /// <summary>
        /// Quantidade de itens a serem exibidos no botão.
        /// </summary>
        public double Quantidade
        {
            get { return (double)GetValue(QuantidadeProperty); }
            set { SetValue(QuantidadeProperty, value); }
        }

        /// <summary>
        /// Defaults to null, so the button carries no image until one is assigned.
        /// </summary>
        public static readonly DependencyProperty ImagemProperty = DependencyProperty.Register(nameof(Imagem), typeof(ImageSource), typeof(BotaoAtividade),
            new FrameworkPropertyMetadata(default(ImageSource)));

        /// <summary>
        /// Imagem a ser exibida no botão.
        /// </summary>
        public ImageSource Imagem
        {
            get { return (ImageSource)GetValue(ImagemProperty); }
            set { SetValue(ImagemProperty, value); }
        }

    /// <summary>
    /// Defaults to false.
    /// </summary>
    public static readonly DependencyProperty PossuiLinkProperty = DependencyProperty.Register(nameof(PossuiLink), typeof(bool), typeof(BotaoAtividade),
      new FrameworkPropertyMetadata(default(bool)));

  /// <summary>
  /// Possui link.
  /// </summary>
  public bool PossuiLink
  {
    get { return (bool)GetValue(PossuiLinkProperty); }
    set { SetValue(PossuiLinkProperty, value); }
  }
    #endregion

        public event PropertyChangedEventHandler PropertyChanged;

        #region Construtor

        /// <summary>
        /// Constrói nova instância de BotaoAtividade.
        /// </summary>
        public BotaoAtividade ()
        {
            // Loads the companion markup; the button's named parts exist only after this call.
            InitializeComponent();
        }

        #endregion
    }
}
