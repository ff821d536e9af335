/*
 * Immutable pair of a quantity and a name, set only at initialization.
 */
namespace ValraRen.Views.Modulos.AberturasEPerdas.PainelConfigurarAtividade
{
    public struct ItemMes
    {
        public int Quantidade { get; init; }
        public string Nome { get; init; }
    }
}
