/*
 * Holds a year number and whether that year is selected.
 */
namespace ValraRen.Views.Controls.CalendarMenu3
{
    public class AnoItem
    {
        public bool Selecionado { get; set; }

        public required int Numero { get; init; }
    }
}
