/*
 * Four movement kinds, with Saldo last at value 3.
 */
namespace  ValraRen.Views.Modulos.AberturasEPerdas.Movimentacao
{
    public enum eTipoMovimentacao
    {
        Novo,
        Perdido,
        Recuperado,
        Saldo
    }
}
