using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Services;

/// <summary>
///     Carrega os dados para o ranking.
/// </summary>
public static class RankingServices
{
    
    /// <summary>
    ///     Obtém os principais elementos (módulos) com base nos valores de entrada e saída.
    /// </summary>
    /// <param name="tipoElemento">
    ///     O tipo de elemento de seleção.
    /// </param>
    /// <param name="tipoValor">Tipo de valor do elemento.</param>
    /// <param name="database">Banco de dados.</param>
    /// <returns>
    ///     Uma lista de tuplas representando os módulos do elemento extra que correspondem aos critérios de valor de
    ///     entrada e saída.
    /// </returns>
    public static List<(Entidade entityElement, object entityValue)> GetRanking(eTipoSelecao tipoElemento,
        eTipoSelecao tipoValor, Database database)
    {
        ArgumentNullException.ThrowIfNull(database);
        // The grouping comes from the filter factory and the measure from the element factory.
        // Swapping the two calls would group by the measure type.
        var elementoSelecao = ElementoFactory.GetElementoFiltro(tipoElemento, database);
        var elementoValor = ElementoFactory.GetElemento(tipoValor, database);

        // Entities whose total is exactly zero are dropped before sorting, so they never appear at
        // either end of the ranking. If every total is zero, or there are none, the result is an
        // empty list.
        var entities = elementoValor
            .GetTotalPorEntidade(elementoSelecao)
            .Where(x => Convert.ToDouble(x.Value) != 0)
            .Select(x => new {entity = x.Key, value = x.Value});

        // Ascending order is used only when the value element flags its ranking as inverted, so
        // the lowest total comes first. OrderBy is stable, so tied totals keep the order returned
        // by GetTotalPorEntidade.
        if (elementoValor.RankingInvertido)
            return entities
                .OrderBy(x => x.value)
                .Select(x => (x.entity, x.value))
                .ToList();

        return entities
            .OrderByDescending(x => x.value)
            .Select(x => (x.entity, x.value))
            .ToList();
    }

    /// <summary>
    ///     Retorna uma lista de tuplas que representam as entidades e seus respectivos valores, de acordo com o filtro e o
    ///     valor especificados.
    /// </summary>
    /// <param name="tipoElemento">O tipo de elemento do filtro.</param>
    /// <param name="tipoValor">O tipo de valor do elemento.</param>
    /// <param name="database">Banco de dados.</param>
    /// <param name="vendas">Vendas.</param>
    /// <param name="vendasProdutos">Vendas produtos.</param>
    /// <returns>
    ///     Uma lista de tuplas que representam as entidades e seus respectivos valores, de acordo com o filtro e o valor
    ///     especificados.
    ///     O tipo de retorno é List&lt;(Entidade entityElement, object entityValue)&gt;.
    /// </returns>
    public static List<(Entidade entityElement, object entityValue)> GetRanking(eTipoSelecao tipoElemento,
        eTipoSelecao tipoValor, Database database, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        ArgumentNullException.ThrowIfNull(database);
        ArgumentNullException.ThrowIfNull(vendas);
        ArgumentNullException.ThrowIfNull(vendasProdutos);

        var elementoSelecao = ElementoFactory.GetElementoFiltro(tipoElemento, database);
        var elementoValor = ElementoFactory.GetElemento(tipoValor, database);

        // This does the same as the overload above, but totals only the given sales and sale items
        // instead of the whole database. Zero totals are dropped here too.
        var entities = elementoValor
            .GetTotalPorEntidade(elementoSelecao, vendas, vendasProdutos)
            .Where(x => Convert.ToDouble(x.Value) != 0)
            .Select(x => new {entity = x.Key, value = x.Value});
        
        // This must stay in step with the other overload so that both rank in the same direction
        // for the same measure.
        if (elementoValor.RankingInvertido)
            return entities
                .OrderBy(x => x.value)
                .Select(x => (x.entity, x.value))
                .ToList();

        return entities
            .OrderByDescending(x => x.value)
            .Select(x => (x.entity, x.value))
            .ToList();
    }


    /// <summary>
    ///     Determines if a given table selection type and value element combination represents a percentage.
    /// </summary>
    /// <param name="elementoSelecao">The table selection type.</param>
    /// <param name="elementoValor">The value element.</param>
    /// <returns>
    /// <c>true</c> if the table selection type and value element combination represents a percentage; otherwise, <c>false</c>.
    /// </returns>
    public static bool PossuiPercentual(IElementoFiltro elementoSelecao, IElemento elementoValor)
    {
        // The checks run in order and the first match decides. Customer and product characteristic
        // measures are always shown as a percentage, whatever the grouping is.
        if (elementoValor.CategoriaElemento is 
            eCategoriaElemento.CaracteristicaDeCliente 
            or eCategoriaElemento.CaracteristicaDeProduto) return true;
        
        if (elementoValor.CategoriaElemento is eCategoriaElemento.TipoPessoa or 
            eCategoriaElemento.Estado or eCategoriaElemento.Pedido) return false;

        // A measure with no TipoBanco never gets a percentage. This check comes before any rule
        // that looks at the grouping.
        if (elementoValor.TipoBanco is null) return false;

        // Product groupings never get a percentage for measures that reach this point.
        if (elementoSelecao.CategoriaElemento == eCategoriaElemento.Produto) return false;

        // State and city groupings are checked by the measure's selection type, not its category.
        // State also accepts City.
        if (elementoSelecao.TipoElemento == eTipoSelecao.Estado)
            return elementoValor.TipoElemento is eTipoSelecao.Cliente or eTipoSelecao.Cidade or eTipoSelecao.Pedido or eTipoSelecao.ItemDePedido;

        if (elementoSelecao.TipoElemento == eTipoSelecao.Cidade)
            return elementoValor.TipoElemento is eTipoSelecao.Cliente or eTipoSelecao.Pedido or eTipoSelecao.ItemDePedido;

        if (elementoSelecao.CategoriaElemento == eCategoriaElemento.CaracteristicaDeCliente)
            return elementoValor.CategoriaElemento == eCategoriaElemento.Cliente;

        if (elementoSelecao.CategoriaElemento == eCategoriaElemento.CaracteristicaDePedido)
            return elementoValor.CategoriaElemento == eCategoriaElemento.Pedido;

        if (elementoSelecao.CategoriaElemento == eCategoriaElemento.CaracteristicaDeProduto)
            return elementoValor.CategoriaElemento == eCategoriaElemento.Produto;

        if (elementoSelecao.CategoriaElemento == eCategoriaElemento.Pedido)
            return elementoValor.CategoriaElemento == eCategoriaElemento.ItemDePedido;

        // The `or` sits inside the pattern, so this reads as a customer grouping with a customer
        // or order measure. Any other grouping gives false.
        return elementoSelecao.CategoriaElemento == eCategoriaElemento.Cliente &&
               elementoValor.CategoriaElemento is eCategoriaElemento.Cliente or eCategoriaElemento.Pedido;
    }
}
