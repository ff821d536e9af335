/*
 * Holds one row comparing an entity across two periods, pairing each raw value with its display
 * text, plus a float change figure and the difference.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Historico.ComparacaoDePeriodos
{
    public class ItemLista
    {
        /// <summary>
        /// Stores the arguments as given without checks or formatting, so callers must keep each
        /// formatted string consistent with its raw value.
        /// </summary>
        public ItemLista(Entidade entidade, object valor1, string valorFormatado1, object valor2, string valorFormatado2, float evolucao, object diferenca, string diferencaFormatada)
        {
            Entidade = entidade;
            Valor1 = valor1;
            ValorFormatado1 = valorFormatado1;
            Valor2 = valor2;
            ValorFormatado2 = valorFormatado2;
            Evolucao = evolucao;
            Diferenca = diferenca;
            DiferencaFormatada = diferencaFormatada;
        }

        public Entidade Entidade { get; init; }
        public object Valor1 { get; init; }
        public string ValorFormatado1 { get; init; }
        public object Valor2 { get; init; }
        public string ValorFormatado2 { get; init; }
        public float Evolucao { get; init; }
        public object Diferenca { get; init; }
        public string DiferencaFormatada { get; init; }
        /// <summary>
        /// Compared through dynamic at run time, so Diferenca must hold a type with a &gt; operator
        /// against int: a boxed 12.5 gives true, while 0 or -3 give false.
        /// </summary>
        public bool DiferencaPositiva => (dynamic)Diferenca > 0;
    }
}
