/*
 * Describes one month cell of the month panel: its number 1 to 12, display name, whether it lies
 * in the allowed period, and whether it is selected.
 */
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.CalendarMenu3
{
  public struct MesItem
  {
    public required int Numero { get; init; }
    public required string Nome { get; init; }
    public required bool Habilitado { get; init; }
    public required bool Selecionado { get; set; }
  }
}
