/*
 * Two report kinds, with Inteligente as the default 0 and RFV as 1.
 */
namespace ValraRen.Views.Modulos.Clientes.Avaliacao
{
    public enum eTipoRelatorioAvaliacao
    {
        Inteligente,
        RFV,
    }
}
