/*
 * Nine ranking criteria from ValorTotal to CidadesAtendidas, numbered 0 to 8 by position.
 */
namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance
{
    public enum eTipoRanking
    {
        ValorTotal,
        ClientesAtendidos,
        ClientesAbertos,
        PedidosRealizados,
        TicketMedio,
        RentabilidadeTotal,
        Margem,
        MixDeProdutos,
        CidadesAtendidas,
    }
}
