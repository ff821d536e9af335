/*
 * Six tab choices from Periodo to Ano, numbered 0 to 5 by position.
 */
namespace ValraRen.Views.Controls.CalendarMenu3
{
    public enum EAbaSelecionada
    {
        Periodo,
        Semana,
        Mes,
        Trimestre,
        Semestre,
        Ano,
    }
}
