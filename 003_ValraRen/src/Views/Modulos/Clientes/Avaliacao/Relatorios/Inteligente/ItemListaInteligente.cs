/*
 * Holds one grid row of the intelligent assessment: the client entity and, for each criterion, its
 * score with a description.
 */
using ValraRen.VirtualDatabase.DataModel;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;

namespace ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios.Inteligente;
/// <summary>
/// Rows are created in Inteligente.Atualiza, which sets every property listed here.
/// </summary>
public class ItemListaInteligente
{
    public Entidade Entidade { get; set; }
    public NotaComDescricao AvaliacaoGeral { get; set; }
    public float? ChanceDePerda { get; set; }
    public NotaComDescricao UltimaCompra { get; set; }
    public NotaComDescricao TicketMedio { get; set; }
    public NotaComDescricao Frequencia { get; set; }
    public NotaComDescricao Crescimento { get; set; }
    public NotaComDescricao MixDeProdutos { get; set; }
}
