/*
 * Two contact data kinds, with Telefone as 0 and Email as 1.
 */
using Cyreren.Helpers.Attributes;

namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato.DadosContato
{
    public enum eTipoDadoContato
    {
        Telefone,
        Email
    }
}
