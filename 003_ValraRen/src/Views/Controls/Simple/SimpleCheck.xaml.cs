/*
 * A check box with a notifying caption text and image, plus PossuiTexto, which reports whether the
 * caption has visible content.
 */
using ValraRen.Model;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Controls.Simple;

/// <summary>
/// Interação lógica para SimpleCheck.xaml
/// </summary>
public partial class SimpleCheck : CheckBox, INotifyPropertyChanged
{
    private string _texto;
    private ImageSource _imagem;

    public string Texto
	{
		get
		{
			return _texto;
		}
		set
		{
			if (string.Equals(this._texto, value, System.StringComparison.Ordinal))
			{
				return;
			}
			this._texto = value;
			// PossuiTexto is derived from Texto and has no setter, so it is announced here for
			// bindings to refresh.
			this.OnPropertyChanged(nameof(PossuiTexto));
            this.OnPropertyChanged(nameof(Texto));
		}
	}
	public ImageSource Imagem
	{
		get
		{
			return _imagem;
		}
		set
		{
			if (object.Equals(this._imagem, value))
			{
				return;
			}
			this._imagem = value;
			this.OnPropertyChanged(nameof(Imagem));
		}
	}
    /// <summary>
    /// False for null, empty or whitespace-only text.
    /// </summary>
    public bool PossuiTexto => !string.IsNullOrWhiteSpace(Texto);

    public event PropertyChangedEventHandler? PropertyChanged;

    public SimpleCheck()
	{
		InitializeComponent();
	}

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
