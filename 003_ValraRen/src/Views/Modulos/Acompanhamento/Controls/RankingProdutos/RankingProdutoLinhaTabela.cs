/*
 * Holds one ranking table row: a product name and its decimal value, both set only at
 * initialization.
 */
#nullable enable
namespace Views.Modulos.Acompanhamento.Controls.RankingProdutos;

public class RankingProdutoLinhaTabela
{
    public string  Produto { get; init; }
    public decimal Valor   { get; init; }
}
