/*
 * Event data carrying one ImageSource, set by the constructor and replaceable by handlers through
 * the public setter.
 */
using System;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Views.Pagina;

public class IconeAlteradoEventArgs : EventArgs
{
    public ImageSource Icone { get; set; }

    public IconeAlteradoEventArgs(ImageSource novoIcone)
    {
        Icone = novoIcone;
    }
}
