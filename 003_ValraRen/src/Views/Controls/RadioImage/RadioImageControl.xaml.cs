/*
 * A RadioButton subclass that adds text, value, icon and tooltip settings as WPF dependency
 * properties. Every registration happens in the static constructor, which runs before any instance
 * exists, so the fields are set before the XAML loaded by InitializeComponent assigns any of them.
 * Three read-only properties derive values from the registered ones: the icon to show when
 * selected, with a fallback to the normal icon, and two tooltip visibility flags. None of the
 * registrations attaches a change callback.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using PropertyChanged;

namespace ValraRen.Views.Controls.RadioImage;

public partial class RadioImageControl : RadioButton, INotifyPropertyChanged
{
    #region Construtor

    public RadioImageControl()
    {
        InitializeComponent();
    }

    #endregion

    #region Métodos [Estáticos]

    /// <summary>
    /// The DependencyProperty fields have no initializers, so this is the only place they get a
    /// value; a field whose registration is missing stays null and its GetValue and SetValue calls
    /// throw.
    /// </summary>
    static RadioImageControl()
    {
        TagNovoVisivelProperty = DependencyProperty.Register(nameof(TagNovoVisivel), typeof(bool), typeof(RadioImageControl), new FrameworkPropertyMetadata(default(bool)));

        SetaVisivelProperty = DependencyProperty.Register(nameof(SetaVisivel), typeof(bool), typeof(RadioImageControl), new FrameworkPropertyMetadata(default(bool)));

        DescricaoToolTipProperty = DependencyProperty.Register(nameof(DescricaoToolTip), typeof(string), typeof(RadioImageControl), new FrameworkPropertyMetadata(null));

        ImagemToolTipProperty = DependencyProperty.Register(nameof(ImagemToolTip), typeof(ImageSource), typeof(RadioImageControl), new FrameworkPropertyMetadata(null));

        FonteTextoProperty = DependencyProperty.Register(nameof(FonteTexto), typeof(FontFamily), typeof(RadioImageControl), new FrameworkPropertyMetadata(null));

        // The icon is centered in its column unless a caller sets another alignment.
        AlinhamentoIconeProperty = DependencyProperty.Register(nameof(AlinhamentoIcone), typeof(HorizontalAlignment), typeof(RadioImageControl), new FrameworkPropertyMetadata(HorizontalAlignment.Center));

        // Default layout: a 30-wide icon column, a 20 by 20 icon (set below), a 500 maximum text
        // width, and Stretch.Fill, which scales the image to that box without keeping its aspect
        // ratio.
        LarguraColunaIconeProperty = DependencyProperty.Register(nameof(LarguraColunaIcone), typeof(double), typeof(RadioImageControl), new FrameworkPropertyMetadata(30d));

        LarguraMaximaTextoProperty = DependencyProperty.Register(nameof(LarguraMaximaTexto), typeof(double), typeof(RadioImageControl), new FrameworkPropertyMetadata(500d));

        StretchImageProperty = DependencyProperty.Register(nameof(StretchImage), typeof(Stretch), typeof(RadioImageControl), new FrameworkPropertyMetadata(Stretch.Fill));

        LarguraIconeProperty = DependencyProperty.Register(nameof(LarguraIcone), typeof(double), typeof(RadioImageControl), new FrameworkPropertyMetadata(20d));

        AlturaIconeProperty = DependencyProperty.Register(nameof(AlturaIcone), typeof(double), typeof(RadioImageControl), new FrameworkPropertyMetadata(20d));

        IconeSelecionadoProperty = DependencyProperty.Register(nameof(IconeSelecionado), typeof(ImageSource), typeof(RadioImageControl), new FrameworkPropertyMetadata(null));

        IconeProperty = DependencyProperty.Register(nameof(Icone), typeof(ImageSource), typeof(RadioImageControl), new FrameworkPropertyMetadata(null));

        ValorProperty = DependencyProperty.Register(nameof(Valor), typeof(string), typeof(RadioImageControl), new FrameworkPropertyMetadata(null));

        // Texto, Valor, the icons, the font and the tooltip description all default to null, so an
        // unset control has no text and no image.
        TextoProperty = DependencyProperty.Register(nameof(Texto), typeof(string), typeof(RadioImageControl), new FrameworkPropertyMetadata(null));
    }

    #endregion

    #region PropriedadesDependencia

    public String Texto
    {
        get => (String)GetValue(TextoProperty);
        set => SetValue(TextoProperty, value);
    }

    public static readonly System.Windows.DependencyProperty TextoProperty;

    public String Valor
    {
        get => (String)GetValue(ValorProperty);
        set => SetValue(ValorProperty, value);
    }

    /// <summary>
    /// Stored separately from the displayed Texto, so the value a caller reads back can differ from
    /// the text shown.
    /// </summary>
    public static readonly System.Windows.DependencyProperty ValorProperty;

    public ImageSource Icone
    {
        get => (ImageSource)GetValue(IconeProperty);
        set => SetValue(IconeProperty, value);
    }

    public static readonly System.Windows.DependencyProperty IconeProperty;

    public ImageSource IconeSelecionado
    {
        get => (ImageSource)GetValue(IconeSelecionadoProperty);
        set => SetValue(IconeSelecionadoProperty, value);
    }

    /// <summary>
    /// Example: with Icone set and IconeSelecionado left null, this returns Icone; once
    /// IconeSelecionado is set it wins. It is recomputed on each read and is not a dependency
    /// property.
    /// </summary>
    public ImageSource IconeSelecionadoValido => IconeSelecionado ?? Icone;

    public static readonly System.Windows.DependencyProperty IconeSelecionadoProperty;

    public Double AlturaIcone
    {
        get => (Double)GetValue(AlturaIconeProperty);
        set => SetValue(AlturaIconeProperty, value);
    }

    public static readonly System.Windows.DependencyProperty AlturaIconeProperty;

    public Double LarguraIcone
    {
        get => (Double)GetValue(LarguraIconeProperty);
        set => SetValue(LarguraIconeProperty, value);
    }

    public static readonly System.Windows.DependencyProperty LarguraIconeProperty;

    public Stretch StretchImage
    {
        get => (Stretch)GetValue(StretchImageProperty);
        set => SetValue(StretchImageProperty, value);
    }

    public static readonly System.Windows.DependencyProperty StretchImageProperty;
    
    public Double LarguraMaximaTexto
    {
        get => (Double)GetValue(LarguraMaximaTextoProperty);
        set => SetValue(LarguraMaximaTextoProperty, value);
    }

    public static readonly System.Windows.DependencyProperty LarguraMaximaTextoProperty;

    public Double LarguraColunaIcone
    {
        get => (Double)GetValue(LarguraColunaIconeProperty);
        set => SetValue(LarguraColunaIconeProperty, value);
    }

    public static readonly System.Windows.DependencyProperty LarguraColunaIconeProperty;

    public HorizontalAlignment AlinhamentoIcone
    {
        get => (HorizontalAlignment)GetValue(AlinhamentoIconeProperty);
        set => SetValue(AlinhamentoIconeProperty, value);
    }

    public static readonly System.Windows.DependencyProperty AlinhamentoIconeProperty;

    public FontFamily FonteTexto
    {
        get => (FontFamily)GetValue(FonteTextoProperty);
        set => SetValue(FonteTextoProperty, value);
    }

    public static readonly System.Windows.DependencyProperty FonteTextoProperty;

    public ImageSource ImagemToolTip
    {
        get => (ImageSource)GetValue(ImagemToolTipProperty);
        set => SetValue(ImagemToolTipProperty, value);
    }

    public static readonly System.Windows.DependencyProperty ImagemToolTipProperty;

    public string? DescricaoToolTip
    {
        // The cast yields null while the property is unset, since it was registered with a null
        // default.
        get => (string)GetValue(DescricaoToolTipProperty);
        set => SetValue(DescricaoToolTipProperty, value);
    }

    public static readonly System.Windows.DependencyProperty DescricaoToolTipProperty;

    /// <summary>
    /// True when a tooltip image exists or the description has text. Example: no image and
    /// description "" gives false; an image alone gives true even with no description.
    /// </summary>
    public Boolean ToolTipVisivel => ImagemToolTip != null || !string.IsNullOrEmpty(DescricaoToolTip);

    /// <summary>
    /// Separate from ToolTipVisivel so an image-only tooltip can be shown while the description
    /// part stays hidden.
    /// </summary>
    public Boolean DescricaoToolTipVisivel => !string.IsNullOrEmpty(DescricaoToolTip);

    /// <summary>
    /// SetaVisivel and TagNovoVisivel both default to false, so the arrow and the new-item tag stay
    /// hidden until turned on.
    /// </summary>
    public Boolean SetaVisivel
    {
        get => (Boolean)GetValue(SetaVisivelProperty);
        set => SetValue(SetaVisivelProperty, value);
    }

    public static readonly System.Windows.DependencyProperty SetaVisivelProperty;

    public Boolean TagNovoVisivel
    {
        get => (Boolean)GetValue(TagNovoVisivelProperty);
        set => SetValue(TagNovoVisivelProperty, value);
    }

    public static readonly System.Windows.DependencyProperty TagNovoVisivelProperty;

    #endregion

    #region Eventos

    public event PropertyChangedEventHandler? PropertyChanged;

    #endregion
}
