/*
 * Abstract user control base whose subclasses must provide a BotaoFecharClicado event.
 */
using System;
using System.Windows.Controls;

namespace ValraRen.Model;

public abstract class Painel : UserControl
{
    public abstract event EventHandler BotaoFecharClicado;
}
