/*
 * Five customer tabs, with HistoricoDeVendas as the default 0 and NaoComprados as 4.
 */
namespace Views.Modulos.Clientes.Clientes
{
    public enum eTipoAbaCliente
    {
        HistoricoDeVendas,
        Contato,
        Observacoes,
        MaisComprados,
        NaoComprados
    }
}
