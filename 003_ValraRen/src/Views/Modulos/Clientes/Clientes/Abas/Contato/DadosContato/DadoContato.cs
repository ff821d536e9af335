/*
 * Holds one contact value together with its origin and type.
 */
namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato.DadosContato;

public class DadoContato
{
    public required string Valor { get; set; }
    public required eOrigemDadoContato Origem { get; set; }
    public required eTipoDadoContato Tipo { get; set; }
}
