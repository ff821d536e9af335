using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;
public partial class ProdutoCampo1 : IElemento, IElementoFiltro
{
    /// <summary> Retorna os <see cref="Entidade">ProdutoCampo1</see> mais <see cref="VendaProduto">VendaProdutos</see> relacionadas a eles que estão fora do período.
    /// Para retornar todas as <see cref="VendaProduto">VendaProdutos</see> das <see cref="Entidade">Vendas</see> é necessário utilizar
    /// <see cref="GetVendasProdutosPorEntidade(IEnumerable{Venda}, IEnumerable{VendaProduto})">este método</see> em conjunto. </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        // The todasAsVendas flag switches the category, product, line and sale sources together.
        // Mixing an out-of-period source with a full one would drop or keep rows inconsistently.
        var listaDeItens = !todasAsVendas ? _virtualDatabase.ProdutosCampos1ForaPeriodo : _virtualDatabase.TodosProdutosCampos1;
        var listaDeProdutos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;

        // O Join com dupla chave primária (produtoCampo1) e (campo1ID) é abstraído aqui para ambos os dados serem salvos na entidade retornada.
        var dadosCampo1sComProdutos = listaDeItens.Join(listaDeProdutos,
                ProdutoCampo1 => ProdutoCampo1.ID,
                produto => produto.Campo1ID,
                (ProdutoCampo1, produto) => new { ProdutoCampo1, produto });

        // A line item is kept only if its product was matched to a category above. When
        // todasAsVendas is false, the line items come from the out-of-period set, the same as the
        // other sources.
        var vendasProdutosFora = dadosCampo1sComProdutos.
            Join(!todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto,
                dados => dados.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (dados, vendaProduto) => new { dados, vendaProduto });

        // A line whose VendaID is not found in this set is dropped by the next join. This happens
        // even if the line's product matched a category.
        var vendasFora = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

        // The date filter runs after every join and keeps both ends of the range, so sales dated
        // on dataInicial and on dataFinal are included. It applies even when todasAsVendas is
        // true. All joins are inner joins, so a category with no product, line or sale in range is
        // left out of the dictionary rather than mapped to an empty list.
        return vendasProdutosFora.
            Join(vendasFora,
                cqj => cqj.vendaProduto.VendaID,
                venda => venda.ID,
                (cqj, venda) => new { cqj, venda }).
            Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal).
            GroupBy(a => a.cqj.dados.ProdutoCampo1,
                a => a.cqj.vendaProduto).
            Select(g => new
            {
                ProdutoCampo1 = g.Key,
                VendasProdutos = g.Select(x => x)
            }).
            ToDictionary(x => x.ProdutoCampo1 as Entidade, x => x.VendasProdutos);
    }

    /// <summary> Retorna os <see cref="Entidade">ProdutoCampo1</see> mais <see cref="VendaProduto">VendaProdutos</see> relacionadas a eles a partir das vendas informadas.
    /// Para retornar as <see cref="Venda">Vendas</see> e <see cref="VendaProduto">VendaProdutos</see> mais atualizadas,
    /// atualize primeiro o banco de dados virtual. </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // O Join com dupla chave primária (produtoCampo1) e (campo1ID) é abstraído aqui para ambos os dados serem salvos na entidade retornada.
        var dadosCampo1sComProdutos = _virtualDatabase.TodosProdutosCampos1.
            Join(_virtualDatabase.TodosProdutos,
                ProdutoCampo1 => ProdutoCampo1.ID,
                produto => produto.Campo1ID,
                (ProdutoCampo1, produto) => new { ProdutoCampo1, produto });

        // É feito o JOIN por chave primária
        var vendasProdutosFora = dadosCampo1sComProdutos.
            Join(vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

        // É feito o JOIN por chave primária
        return vendasProdutosFora.
            Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda }).
            GroupBy(a => a.a.a.ProdutoCampo1,
                a => a.a.vendaProduto).
            Select(g => new
            {
                ProdutoCampo1 = g.Key,
                VendasProdutos = g.Select(x => x)
            }).
            ToDictionary(x => x.ProdutoCampo1 as Entidade, x => x.VendasProdutos);
    }
}
