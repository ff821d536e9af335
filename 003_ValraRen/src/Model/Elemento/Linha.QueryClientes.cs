/*
 * Lists which clients bought from which product lines by chaining inner joins from line to
 * product, sale item, sale and client on the shared in-memory data source. Each query picks either
 * the full collections or the narrower ones, depending on its flag. The result is a sequence of
 * (line as Entidade, client) pairs. The queries are deferred, so the joins run each time the
 * result is enumerated, not when the method returns. Only the date-range version filters by the
 * sale's issue date.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento;

/// <summary>Line element — implements IElemento + IElementoFiltro.</summary>
public partial class Linha : IElemento, IElementoFiltro
{
    #region IElementoFiltro()

    /// <summary>
    /// Returns each (line, client) pair at most once across every sale linking them; lines with no
    /// product, sale or client match are dropped by the inner joins.
    /// </summary>
    public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
    {
        // With the flag set, every collection in the chain switches to its full counterpart, so
        // all five sources must stay consistent with each other.
        IEnumerable<VirtualDatabase.DataModel.Linha> linhas = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.Linhas;
        IEnumerable<VirtualDatabase.DataModel.Produto> produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
        // Pairs each line with each of its products (Produto.LinhaID equals Linha.ID); a line with
        // three products yields three rows.
        IEnumerable<(VirtualDatabase.DataModel.Linha linha, VirtualDatabase.DataModel.Produto produto)> linhasProdutos = linhas.Join(produtos,
            linha => linha.ID,
            produto => produto.LinhaID,
            (linha, produto) => (linha, produto));
        IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
        // One row per sale item of each product, so a product sold in several sales multiplies the
        // rows.
        IEnumerable<((VirtualDatabase.DataModel.Linha linha, VirtualDatabase.DataModel.Produto produto) linhaProduto, VirtualDatabase.DataModel.VendaProduto vendaProduto)> linhasProdutosVendasProduto = linhasProdutos.Join(vendasProduto,
            a => a.produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => (a, vendaProduto));
        IEnumerable<VirtualDatabase.DataModel.Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
        // Attaches the sale header through VendaProduto.VendaID; sale items whose sale is missing
        // from the chosen collection disappear here.
        IEnumerable<(((VirtualDatabase.DataModel.Linha linha, VirtualDatabase.DataModel.Produto produto) linhaProduto, VirtualDatabase.DataModel.VendaProduto vendaProduto) linhaProdutoVendaProduto, VirtualDatabase.DataModel.Venda venda)> linhasProdutosVendasProdutoVendas = linhasProdutosVendasProduto.Join(vendas,
           a => a.vendaProduto.VendaID,
           venda => venda.ID,
           (a, venda) => (a, venda));
        IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
        // Attaches the buyer through Venda.ClienteID, completing the path from line to client.
        IEnumerable<((((VirtualDatabase.DataModel.Linha linha, VirtualDatabase.DataModel.Produto produto) linhaProduto, VirtualDatabase.DataModel.VendaProduto vendaProduto) linhaProdutoVendaProduto, VirtualDatabase.DataModel.Venda venda) linhaProdutoVendaProdutoVenda, VirtualDatabase.DataModel.Cliente cliente)> linhasProdutosVendasProdutoVendasClientes = linhasProdutosVendasProdutoVendas.Join(clientes,
            a => a.venda.ClienteID,
            cliente => cliente.ID,
            (a, cliente) => (a, cliente));

        // Keeps only the line and client from the nested tuple, so rows from different products or
        // sales now look alike.
        IEnumerable<(VirtualDatabase.DataModel.Linha linha, VirtualDatabase.DataModel.Cliente cliente)> linhasClientes = linhasProdutosVendasProdutoVendasClientes.Select(a => (a.linhaProdutoVendaProdutoVenda.linhaProdutoVendaProduto.linhaProduto.linha, a.cliente));
        // Grouping on an anonymous type of line and client removes the duplicates: if client C1
        // bought two products of line L1 in two sales, four rows collapse into one (L1, C1) pair.
        return linhasClientes.GroupBy(a => new
        {
            a.linha,
            a.cliente
        }).Select(g => (((VirtualDatabase.DataModel.Entidade)g.Key.linha, g.Key.cliente)));
    }

    /// <summary>
    /// Uses the narrower collections, the same as passing false for the flag.
    /// </summary>
    public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
    { return GetQueryClientes(dataInicial, dataFinal, false); }

    /// <summary>
    /// Unlike the first method, this one does not group, so a (line, client) pair appears once per
    /// matching sale item within the range.
    /// </summary>
    public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        // Without the flag, the chain reads the ForaPeriodo collections instead of the default
        // ones.
        IEnumerable<VirtualDatabase.DataModel.Linha> linhas = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.LinhasForaPeriodo;
        IEnumerable<VirtualDatabase.DataModel.Produto> produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
        IEnumerable<(VirtualDatabase.DataModel.Linha linha,
                VirtualDatabase.DataModel.Produto produto)
            > linhasProdutos = linhas.Join(produtos,
            linha => linha.ID,
            produto => produto.LinhaID,
            (linha, produto) => (linha, produto));
        IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
        IEnumerable<((VirtualDatabase.DataModel.Linha linha,
                VirtualDatabase.DataModel.Produto produto) linhaProduto,
                VirtualDatabase.DataModel.VendaProduto vendaProduto)
            > linhasProdutosVendasProduto = linhasProdutos.Join(vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => (a, vendaProduto));
        IEnumerable<VirtualDatabase.DataModel.Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
        IEnumerable<(((VirtualDatabase.DataModel.Linha linha,
                VirtualDatabase.DataModel.Produto produto) linhaProduto,
                VirtualDatabase.DataModel.VendaProduto vendaProduto) linhaProdutoVendaProduto,
                VirtualDatabase.DataModel.Venda venda)
            > linhasProdutosVendasProdutoVendas = linhasProdutosVendasProduto.Join(vendas,
               a => a.vendaProduto.VendaID,
               venda => venda.ID,
               (a, venda) => (a, venda));
        IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
        // The date filter runs after the client join and includes both ends: with dataInicial
        // equal to dataFinal only that day's sales count, and with dataInicial after dataFinal the
        // result is empty.
        IEnumerable<((((VirtualDatabase.DataModel.Linha linha,
                VirtualDatabase.DataModel.Produto produto) linhaProduto,
                VirtualDatabase.DataModel.VendaProduto vendaProduto) linhaProdutoVendaProduto,
                VirtualDatabase.DataModel.Venda venda) linhaProdutoVendaProdutoVenda,
                VirtualDatabase.DataModel.Cliente cliente)
            > linhasProdutosVendasProdutoVendasClientes = linhasProdutosVendasProdutoVendas.Join(clientes,
            a => a.venda.ClienteID,
            cliente => cliente.ID,
            (a, cliente) => (linhaProdutoVendaProdutoVenda: a, cliente)
            ).Where(a => (a.linhaProdutoVendaProdutoVenda.venda.Emissao >= dataInicial) && (a.linhaProdutoVendaProdutoVenda.venda.Emissao <= dataFinal));
        IEnumerable<(VirtualDatabase.DataModel.Linha linha, VirtualDatabase.DataModel.Cliente cliente)> linhasClientes = linhasProdutosVendasProdutoVendasClientes.Select(a => (a.linhaProdutoVendaProdutoVenda.linhaProdutoVendaProduto.linhaProduto.linha, a.cliente));
        // Casts each line to Entidade to match the interface's tuple shape; nothing is merged, so
        // repeated pairs are kept.
        return linhasClientes.Select(g => (((VirtualDatabase.DataModel.Entidade)g.linha, g.cliente)));
    }
    #endregion
}
