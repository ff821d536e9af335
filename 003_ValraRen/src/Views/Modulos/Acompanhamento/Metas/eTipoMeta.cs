/*
 * Values start at 1, so the default value 0 names no goal type.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public enum eTipoMeta
    {
        Valor = 1,
        AberturaClientes = 2
    }
}
