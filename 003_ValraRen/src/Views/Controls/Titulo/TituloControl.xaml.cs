/*
 * Code-behind for a title control whose text is a bindable dependency property, while its tooltip
 * text, style and image are plain properties set directly.
 */
#nullable enable

using System.ComponentModel;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Views.Controls.Titulo;

public partial class TituloControl : UserControl, INotifyPropertyChanged
{
    public static readonly DependencyProperty TextoProperty =
        DependencyProperty.Register(nameof(Texto), typeof(string), typeof(TituloControl), new FrameworkPropertyMetadata(""));
    public string Texto
    {
        get => (string)GetValue(TextoProperty);
        set => SetValue(TextoProperty, value);
    }

    public string TextoToolTip { set; get; } = "";

    public Estilo Estilo { set; get; }

    /// <summary>
    /// Turns each two-character backslash-n sequence into Environment.NewLine, so the tooltip text
    /// can ask for line breaks.
    /// </summary>
    public string TextoToolTipTratado => TextoToolTip.Replace("\\n", Environment.NewLine);
    public ImageSource Imagem { set; get; }

    public event PropertyChangedEventHandler? PropertyChanged;

    public TituloControl()
    {
        InitializeComponent();
    }
}
