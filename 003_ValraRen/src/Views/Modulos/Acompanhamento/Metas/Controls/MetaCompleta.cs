/*
 * Shows one goal's progress and turns its buttons into events. The delete, edit and full-screen
 * clicks read the bound DataContext as a MetaAndamento and raise MetaExcluida, MetaEditar or
 * TelaCheia with its ID or the object itself. They do nothing when the context is any other type.
 * The close button raises PopupFechado, and EhPopup is a bindable flag whose changes are announced
 * through the class's own PropertyChanged.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using ValraRen.Model;
using ValraRen.Views.Controls.PopupCompartilhamento;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Controls;

public partial class MetaCompleta : UserControl, global::Views.Modulos.Acompanhamento.Metas.Controls.IMetaCompletaControl, INotifyPropertyChanged
{
    private bool _ehPopup;


    public bool EhPopup
    {
        get => _ehPopup;
        set
        {
            // Skipping equal values keeps PropertyChanged from firing when nothing actually
            // changed.
            if (_ehPopup == value)
            {
                return;
            }

            _ehPopup = value;
            OnPropertyChanged(nameof(EhPopup));
        }
    }

    public event EventHandler<MetaExcluidaEventArgs>? MetaExcluida;
    public event EventHandler<MetaEditarEventArgs>? MetaEditar;
    public event EventHandler<MetaTelaCheiaEventArgs>? TelaCheia;

    public new event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler? PopupFechado;

    public MetaCompleta()
    {
        InitializeComponent();
        
    }

    private void BotaoExcluir_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not MetaAndamento andamento)
        {
            return;
        }

        // Only the ID travels with the deletion event, and the removal itself is left to whoever
        // subscribes.
        MetaExcluida?.Invoke(this, new MetaExcluidaEventArgs(andamento.ID));
    }

    private void BotaoFechar_MouseDown(object sender, MouseButtonEventArgs e)
    {
        // Forwards the clicked element and the mouse arguments rather than this control, so
        // handlers see the close button as the sender.
        PopupFechado?.Invoke(sender, e);
    }

    private void BotaoEditar_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not MetaAndamento andamento)
        {
            return;
        }

        MetaEditar?.Invoke(this, new MetaEditarEventArgs(andamento));
    }

    private void BotaoTelaCheia_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is not MetaAndamento andamento)
        {
            return;
        }

        TelaCheia?.Invoke(this, new MetaTelaCheiaEventArgs(andamento));
    }

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
