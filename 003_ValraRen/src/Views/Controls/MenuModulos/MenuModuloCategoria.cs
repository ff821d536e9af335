/*
 * A bindable menu category that holds fixed display data (title, icon, tooltip text, brush), an
 * array of MenuModuloItem entries and a list of SubCategoria. Its only changeable state is three
 * flags: Aberto, Visivel and FilhoSelecionado. Each flag raises PropertyChanged only when its
 * value actually changes. Setting Aberto also passes the new value to the optional
 * AberturaAlterada callback.
 */
using ValraRen.Controls.MenuModulos;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Media;

namespace ValraRen.Views.Controls.MenuModulos;

public class MenuModuloCategoria : INotifyPropertyChanged
{
    public required string Titulo { get; init; }
    public required ImageSource Icone { get; init; }
    public string DescricaoToolTip { get; init; } = String.Empty;
    public MenuModuloItem[] Modulos { get; init; } = Array.Empty<MenuModuloItem>();
    public List<SubCategoria> SubCategorias { get; init; } = new List<SubCategoria>();

    public required Brush Cor { get; init; }

    private bool _aberto;
    public bool Aberto
    {
        get => this._aberto;
        set
        {
            if (_aberto == value)
                return;

            _aberto = value;
            // The callback runs before PropertyChanged is raised, so it sees the new value before
            // any binding has been updated.
            OnAbertoChanged();
            OnPropertyChanged(nameof(Aberto));
        }
    }

    /// <summary>
    /// Defaults to false, so a category starts hidden until something sets it, unlike
    /// MenuModuloItem, whose Visivel starts true.
    /// </summary>
    private bool _visivel;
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
    /// <summary>
    /// Init-only. When it is null, changes to Aberto are reported only through PropertyChanged.
    /// </summary>
    public Action<bool>? AberturaAlterada { get; init; }
    public event PropertyChangedEventHandler? PropertyChanged;


    /// <summary>
    /// Public, so calling it directly invokes the callback again with the current value without
    /// changing any state.
    /// </summary>
    public void OnAbertoChanged()
    {
        AberturaAlterada?.Invoke(Aberto);
    }

    private bool _filhoSelecionado;
    public bool FilhoSelecionado
    {
        get => this._filhoSelecionado;
        set
        {
            if(_filhoSelecionado == value)
                return;

            _filhoSelecionado = value;
            OnPropertyChanged(nameof(FilhoSelecionado));
        }
    }

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
