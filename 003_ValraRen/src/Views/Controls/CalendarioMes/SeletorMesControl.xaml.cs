/*
 * Holds the month-selection data types: event arguments carrying the chosen Mes, and a record
 * describing one month entry.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Controls.CalendarioMes;

public class MesSelecionadoEventArgs : EventArgs
{
    public Mes Mes { get; init; }

    public MesSelecionadoEventArgs(Mes mes)
    {
        Mes = mes;
    }
}

public record MesItem
{
    public int Numero { get; init; }
    public string? Nome { get; init; }
    public bool Habilitado { get; init; }
    public bool Selecionado { get; set; }
    public Mes Mes { get; init; }
}
