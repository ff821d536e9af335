/*
 * Holds one ranking entry: an Entidade with its raw value, its display text, a percentage and a
 * position. The constructor assigns all five, and the init-only properties keep them fixed once
 * the object is built.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Desempenho.Ranking
{
    public class ItemListaRanking
    {
        public Entidade Entidade { get; init; }
        /// <summary>
        /// Typed as object, so a value type stored here is boxed; ValorFormatado is stored
        /// separately, and nothing here checks that the two agree.
        /// </summary>
        public object Valor { get; init; }
        public string ValorFormatado { get; init; }
        public float Percentual { get; init; }
        public int Posicao { get; init; }

        public ItemListaRanking(Entidade entidade, object valor, string valorFormatado, float percentual, int posicao)
        {
            this.Entidade = entidade;
            this.Valor = valor;
            this.ValorFormatado = valorFormatado;
            this.Percentual = percentual;
            this.Posicao = posicao;
        }
    }
}
