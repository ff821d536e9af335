/*
 * Sets both visibility flags of every entity in the sequence to the same value; an empty sequence
 * changes nothing.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.VirtualDatabase.Helpers
{
    public static class IEnumerableExtensions
    {
        public static void AtivaTodas(this IEnumerable<Entidade> entidades, bool ativa)
        {
            foreach (var entidade in entidades)
            {
                entidade.Visivel = ativa;
                entidade.VisivelForaDoPeriodo = ativa;
            }
        }
    }
}
