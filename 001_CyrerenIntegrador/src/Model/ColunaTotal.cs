namespace Cyreren.Integrador.Model
{
    /// <summary>
    /// Header of a grid column: title, the total shown under it, and how it is styled.
    /// </summary>
    public class ColunaTotal
    {
        public string Titulo { get; set; }
        public string Total { get; set; }
        public eEstiloTotalColuna Estilo { get; set; }
        public eCorDestaque Cor { get; set; }

        public ColunaTotal(string titulo, string total, eEstiloTotalColuna estilo, eCorDestaque cor)
        {
            Titulo = titulo;
            Total = total;
            Estilo = estilo;
            Cor = cor;
        }

        public override string ToString() => Titulo;
    }
}
