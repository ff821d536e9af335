/*
 * Title and value pair with a settable flag; as a struct, assignment copies it.
 */
namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato.Endereco;

public struct DadoCliente
{
    public required string Titulo { get; init; }
    public required string Valor { get; init; }
    public bool EhUltimoItem { get; set; }
}
