/*
 * Six options with default values 0 to 5, so AvaliacaoGeral is the default.
 */
namespace ValraRen.Services.AvaliacaoInteligente
{
    public enum eTipoAvaliacaoInteligente
    {
        AvaliacaoGeral,
        UltimaCompra,
        TicketMedio,
        Frequencia,
        Crescimento,
        MixDeProdutos,
    }
}
