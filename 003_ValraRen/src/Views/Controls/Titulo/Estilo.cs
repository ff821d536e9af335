/*
 * Three heading levels, H1 to H3, numbered 0 to 2.
 */
namespace ValraRen.Views.Controls.Titulo
{
    public enum Estilo
    {
        H1,
        H2,
        H3,
    }
}
