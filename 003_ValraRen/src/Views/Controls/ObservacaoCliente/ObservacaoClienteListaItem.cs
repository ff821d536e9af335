using ValraRen.Services.ObservacaoCliente;

namespace ValraRen.Views.Controls.ObservacaoCliente
{
    /// <summary>
    /// One note of the customer's list, and whether the signed-in user wrote it (only the author edits it).
    /// </summary>
    public class ObservacaoClienteListaItem(ObservacaoClienteResponse observacao, int usuarioId)
    {
        public ObservacaoClienteResponse Observacao { get; } = observacao;
        public bool AutorEhUsuarioAtual { get; } = observacao.Autor?.UsuarioId == usuarioId;
    }
}
