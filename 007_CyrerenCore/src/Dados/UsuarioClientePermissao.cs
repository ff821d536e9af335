namespace Cyreren.Core.Dados
{
    /// <summary>
    /// One permission of a customer user, as the company API stores it: a column type and one value of it.
    /// </summary>
    public class UsuarioClientePermissao
    {
        public int Tipo { get; set; }
        public string Valor { get; set; }
    }
}
