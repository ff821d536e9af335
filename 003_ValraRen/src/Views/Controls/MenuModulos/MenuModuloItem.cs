/*
 * A bindable model for one menu entry. Its required data is a module value, a title, a normal and
 * a selected icon, and a category name, plus an optional tooltip image, tooltip text and search
 * keywords. Selecionado, Visivel and Novo are its only mutable state. Each raises PropertyChanged
 * only when the value really changes, so repeated assignments cause no extra UI updates.
 */
using ValraRen.Model;
using System;
using System.ComponentModel;
using System.Windows.Media;

namespace ValraRen.Views.Controls.MenuModulos;

public class MenuModuloItem : INotifyPropertyChanged
{
    public required eModulo Modulo { get; init; }
    public required string Titulo { get; init; }
    public required ImageSource Icone { get; init; }
    public required ImageSource IconeSelecionado { get; init; }
    public ImageSource? ImagemTooltip { get; init; }
    public string DescricaoToolTip { get; init; } = String.Empty;
    public required string Categoria { get; init; }
    /// <summary>
    /// Defaults to an empty array rather than null, so code that loops over the keywords needs no
    /// null check.
    /// </summary>
    public string[] Keywords { get; init; } = Array.Empty<string>();

    private bool _selecionado;
    public bool Selecionado
    {
        get => _selecionado;
        set
        {
            if (_selecionado == value)
                return;

            _selecionado = value;
            OnPropertyChanged(nameof(Selecionado));
        }
    }

    /// <summary>
    /// Starts true, so an item is shown until something explicitly hides it.
    /// </summary>
    private bool _visivel = true;
    public bool Visivel
    {
        get => this._visivel;
        set
        {
            if(_visivel == value)
                return;

            _visivel = value; 
            OnPropertyChanged(nameof(Visivel));
        }
    }

    private bool _novo;
    public bool Novo
    {
        get => this._novo;
        set
        {
            // The same change guard as the other setters, written as a positive condition instead
            // of an early return.
            if (_novo != value)
            {
                _novo = value;
                OnPropertyChanged(nameof(Novo));
            }
        }
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
