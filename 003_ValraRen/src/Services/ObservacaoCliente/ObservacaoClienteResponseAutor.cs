/*
 * Author details nested in ObservacaoClienteResponse; only UsuarioId survives conversion to
 * ObservacaoCliente.
 */
namespace ValraRen.Services.ObservacaoCliente
{
    public record ObservacaoClienteResponseAutor
    {
        public int UsuarioId { get; set; }
        public string Nome { get; set; }
        public string Email { get; set; }
        public string Cargo { get; set; }

        /// <summary>
        /// Name, email and Cargo default to empty strings.
        /// </summary>
        public ObservacaoClienteResponseAutor()
        {
            Nome = string.Empty;
            Email = string.Empty;
            Cargo = string.Empty;
        }
    }
}
