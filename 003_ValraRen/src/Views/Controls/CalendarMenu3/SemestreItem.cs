/*
 * Immutable pairing of a Semestre with whether it is selected; both values are required.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Controls.CalendarMenu3;

public struct SemestreItem
{
    public required Semestre Semestre { get; init; }
    public required bool Selecionado { get; init; }
}
