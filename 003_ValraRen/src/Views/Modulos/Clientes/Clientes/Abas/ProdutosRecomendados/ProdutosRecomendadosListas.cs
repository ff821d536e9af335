/*
 * Builds three ranked product lists from the sales of the customer's state. Each method indexes
 * those sales by ID and groups the sale lines by product. It then ranks the products by its own
 * measure, keeps the first QUANTIDADE_ITENS, and turns each product ID into names through
 * Descreve. Every item is flagged with JaAdquirido when the customer's purchased IDs contain it;
 * products are not removed here.
 */
using ValraRen.VirtualDatabase.DataModel;
using Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.MaiorSatisfacao;
using Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.MaisPopulares;
using Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.NovosProdutos;

namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados;

/// <summary>
/// The three recommendation lists of the client screen, built from the sales of the other clients
/// of the customer's state (RecomendacoesVM's parameters): the products most of those clients buy,
/// the products they buy again, and the products whose first sale is the most recent.
/// </summary>
public static class ProdutosRecomendadosListas
{
    /// <summary>
    /// This is the cap on the size of each of the three lists.
    /// </summary>
    public const int QUANTIDADE_ITENS = 30;

    public static List<ListaMaisVendidosItem> MaisPopulares(MaisPopularesParams parametros)
    {
        // ToDictionary throws if two sales share an ID. Every sale line's VendaID must be a key
        // here, or the indexer below throws KeyNotFoundException.
        var vendas = parametros.VendasEstado.ToDictionary(venda => venda.ID);
        var totalClientes = parametros.VendasEstado.Select(venda => venda.ClienteID).Distinct().Count();
        // With no clients the list is empty, which also keeps PercentualClientes from dividing by
        // zero.
        if (totalClientes == 0) return [];

        // Products are ranked by distinct buying clients first, and ties are broken by total
        // quantity. For example, 12 of 40 clients buying 62 units gives PercentualClientes 0.3 and
        // QuantidadeMediaPorCliente Math.Round(62/12) = 5. Math.Round uses banker's rounding, so
        // an average of 2.5 becomes 2.
        return parametros.VendasProdutosEstado
            .GroupBy(vendaProduto => vendaProduto.ProdutoID)
            .Select(g => new { ProdutoID = g.Key, Clientes = g.Select(vp => vendas[vp.VendaID].ClienteID).Distinct().Count(), Quantidade = g.Sum(vp => vp.Quantidade) })
            .OrderByDescending(x => x.Clientes).ThenByDescending(x => x.Quantidade)
            .Take(QUANTIDADE_ITENS)
            .Select(x =>
            {
                var produto = Descreve(parametros.VirtualDatabase, x.ProdutoID);
                return new ListaMaisVendidosItem
                {
                    Produto = produto.Nome, Marca = produto.Marca, Linha = produto.Linha, Grupo = produto.Grupo, Subgrupo = produto.Subgrupo,
                    Campo1 = produto.Campos[0], Campo2 = produto.Campos[1], Campo3 = produto.Campos[2], Campo4 = produto.Campos[3], Campo5 = produto.Campos[4],
                    PercentualClientes = (float)x.Clientes / totalClientes,
                    QuantidadeMediaPorCliente = (int)Math.Round(x.Quantidade / x.Clientes),
                    JaAdquirido = parametros.ProdutosComprados.Contains(x.ProdutoID),
                };
            })
            .ToList();
    }

    /// <summary>
    /// TaxaDeRetorno: the share of the clients who bought the product that bought it on more than
    /// one day.
    /// </summary>
    public static List<ListaSatisfacaoItem> MaiorSatisfacao(MaiorSatisfacaoParams parametros)
    {
        var vendas = parametros.VendasEstado.ToDictionary(venda => venda.ID);

        return parametros.VendasProdutosEstado
            .GroupBy(vendaProduto => vendaProduto.ProdutoID)
            .Select(g =>
            {
                // For each client of the product, this counts the distinct emission dates of the
                // sales that contain it. A client who bought it twice on one day counts as one
                // day.
                var diasPorCliente = g.GroupBy(vp => vendas[vp.VendaID].ClienteID)
                                      .Select(c => c.Select(vp => vendas[vp.VendaID].Emissao).Distinct().Count())
                                      .ToList();
                // Each group has at least one line, so Clientes is never zero and the division
                // below is defined. For example, day counts [1, 3, 2, 1] give 4 clients, 2 returns
                // and a rate of 0.5.
                return new { ProdutoID = g.Key, Clientes = diasPorCliente.Count, Retornos = diasPorCliente.Count(dias => dias > 1) };
            })
            .Select(x => new { x.ProdutoID, x.Clientes, Taxa = (float)x.Retornos / x.Clientes })
            .OrderByDescending(x => x.Taxa).ThenByDescending(x => x.Clientes)
            .Take(QUANTIDADE_ITENS)
            .Select(x =>
            {
                var produto = Descreve(parametros.VirtualDatabase, x.ProdutoID);
                return new ListaSatisfacaoItem
                {
                    Produto = produto.Nome, Marca = produto.Marca, Linha = produto.Linha, Grupo = produto.Grupo, Subgrupo = produto.Subgrupo,
                    Campo1 = produto.Campos[0], Campo2 = produto.Campos[1], Campo3 = produto.Campos[2], Campo4 = produto.Campos[3], Campo5 = produto.Campos[4],
                    TaxaDeRetorno = x.Taxa,
                    Clientes = x.Clientes,
                    JaAdquirido = parametros.ProdutosComprados.Contains(x.ProdutoID),
                };
            })
            .ToList();
    }

    /// <summary>
    /// Newest first sale first; QuantidadePorDia is the quantity sold per day since that sale, up
    /// to the end of the selected period, and is the position value.
    /// </summary>
    public static List<ListaNovosProdutosItem> NovosProdutos(NovosProdutosParams parametros)
    {
        var vendas = parametros.VendasEstado.ToDictionary(venda => venda.ID);
        var dataFinal = parametros.VirtualDatabase.DataFinalSelecionada;

        return parametros.VendasProdutosEstado
            .GroupBy(vendaProduto => vendaProduto.ProdutoID)
            .Select(g => new { ProdutoID = g.Key, PrimeiraVenda = g.Min(vp => vendas[vp.VendaID].Emissao), Quantidade = g.Sum(vp => vp.Quantidade) })
            .OrderByDescending(x => x.PrimeiraVenda)
            .Take(QUANTIDADE_ITENS)
            .Select(x =>
            {
                var produto = Descreve(parametros.VirtualDatabase, x.ProdutoID);
                // The day count is inclusive, so a first sale on the final date gives 1. Max keeps
                // it at least 1 when the first sale falls after the final date. For example, a
                // first sale 10 days before the end gives 11 days, and 22 units sold gives 2 per
                // day.
                var dias = Math.Max(1, dataFinal.DayNumber - x.PrimeiraVenda.DayNumber + 1);
                var quantidadePorDia = (float)(x.Quantidade / dias);
                return new ListaNovosProdutosItem
                {
                    Produto = produto.Nome, Marca = produto.Marca, Linha = produto.Linha, Grupo = produto.Grupo, Subgrupo = produto.Subgrupo,
                    Campo1 = produto.Campos[0], Campo2 = produto.Campos[1], Campo3 = produto.Campos[2], Campo4 = produto.Campos[3], Campo5 = produto.Campos[4],
                    QuantidadePorDia = quantidadePorDia,
                    TotalizadorPosicao = quantidadePorDia,
                    PrimeiraVenda = x.PrimeiraVenda,
                    PrimeiraVendaDiasDescricao = dias == 1 ? "há 1 dia" : $"há {dias} dias",
                    JaAdquirido = parametros.ProdutosComprados.Contains(x.ProdutoID),
                };
            })
            .ToList();
    }

    private static (string Nome, string Marca, string Linha, string Grupo, string Subgrupo, string[] Campos) Descreve(Database database, int produtoID)
    {
        // An unknown product ID gives blank names, but still a five-element Campos array, so the
        // indexes 0 to 4 used by the callers stay valid.
        var produto = database.TodosProdutos.FirstOrDefault(p => p.ID == produtoID);
        if (produto is null) return ("", "", "", "", "", ["", "", "", "", ""]);

        // A missing marca, linha, grupo, subgrupo or field record gives an empty name instead of
        // null.
        static string Nome(IEnumerable<Entidade> tabela, int id) => tabela.FirstOrDefault(e => e.ID == id)?.Nome ?? "";

        return (produto.Nome,
                Nome(database.TodasMarcas, produto.MarcaID),
                Nome(database.TodasLinhas, produto.LinhaID),
                Nome(database.TodosGrupos, produto.GrupoID),
                Nome(database.TodosSubgrupos, produto.SubgrupoID),
                [Nome(database.TodosProdutosCampos1, produto.Campo1ID), Nome(database.TodosProdutosCampos2, produto.Campo2ID),
                 Nome(database.TodosProdutosCampos3, produto.Campo3ID), Nome(database.TodosProdutosCampos4, produto.Campo4ID),
                 Nome(database.TodosProdutosCampos5, produto.Campo5ID)]);
    }
}
