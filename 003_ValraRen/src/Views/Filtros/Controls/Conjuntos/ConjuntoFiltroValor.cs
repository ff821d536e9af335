namespace ValraRen.Views.Filtros.Controls.Conjuntos
{
    /// <summary>
    /// One line of a saved filter set: "2 produtos" and the values.
    /// </summary>
    public class ConjuntoFiltroValor(string descricao, string valor)
    {
        public string Descricao { get; } = descricao;
        public string Valor { get; } = valor;
    }
}
