/*
 * Defines value types for one row of a list: an entity, six grade-and-description pairs and an
 * optional loss chance. Every property is required and init-only, so each object initializer must
 * set all of them, and none can change afterwards.
 */
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using System.Runtime.CompilerServices;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;

namespace ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios.Inteligente
{

    public struct ItemListaInteligente
    {
        required public Entidade Entidade { get; init; }

        required public NotaComDescricao AvaliacaoGeral { get; init; }
        required public NotaComDescricao UltimaCompra { get; init; }
        required public NotaComDescricao TicketMedio { get; init; }
        required public NotaComDescricao Frequencia { get; init; }
        required public NotaComDescricao Crescimento { get; init; }
        required public NotaComDescricao MixDeProdutos { get; init; }
        /// <summary>
        /// Nullable, so a row can be built with no loss chance.
        /// </summary>
        required public float? ChanceDePerda { get; init; }
    }
    public struct NotaComDescricao
    {
        required public Nota Nota { get; init; }

        required public string Descricao { get; init; }

        /// <summary>
        /// Copies the item's Nota as the grade and its Valor as the description.
        /// </summary>
        public static NotaComDescricao FromAvaliacaoItem(AvaliacaoItem avaliacaoItem)
        {
            return new NotaComDescricao
            {
                Nota = avaliacaoItem.Nota,
                Descricao = avaliacaoItem.Valor
            };
        }
    }
}
