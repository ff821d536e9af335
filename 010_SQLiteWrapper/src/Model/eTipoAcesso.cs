/*
 * Selects in CarregaBanco whether the connection opens immediately.
 */
namespace SQLiteWrapper.Model
{
    public enum eTipoAcesso
    {
        Disco,
        Memoria
    }
}
