using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento;

public partial class Marca : IElemento, IElementoFiltro
{
    /// <summary>
    /// Inner joins drop any brand, product, sale item or sale that has no match at the next step.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
    {
        var queryMarca = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.Marcas;
        var queryProduto = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

        var marcasProdutos = queryMarca.Join(queryProduto,
                        marca => marca.ID,
                        produto => produto.MarcaID,
                        (marca, produto) => new { marca, produto });

        var queryVendaProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

        var marcasVendasProduto = marcasProdutos.Join(queryVendaProduto,
               a => a.produto.ID,
               vendaProduto => vendaProduto.ProdutoID,
               (a, vendaProduto) => new { a, vendaProduto });

        var queryVenda = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

        var marcasVendas = marcasVendasProduto.Join(queryVenda,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

        var queryCliente = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

        var marcasClientes = marcasVendas.Join(queryCliente,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente });

        // Grouping on the customer and brand together removes repeats. For example, one sale with
        // two products of the same brand gives two joined rows but a single pair. The sales kept
        // as group elements are never read.
        return marcasClientes.GroupBy(a => new { a.cliente, a.a.a.a.marca }, a => a.a.venda)
                                            .Select(g => ((Entidade)g.Key.marca, g.Key.cliente));
    }

    /// <summary>
    /// Passing false makes this overload read the ForaPeriodo collections.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryClientes(dataInicial, dataFinal, false);
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var queryMarca = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.MarcasForaPeriodo;
        var queryProduto = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

        var marcasProdutos = queryMarca.Join(queryProduto,
                        marca => marca.ID,
                        produto => produto.MarcaID,
                        (marca, produto) => new { marca, produto });

        var queryVendaProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

        var marcasVendasProduto = marcasProdutos.Join(queryVendaProduto,
               a => a.produto.ID,
               vendaProduto => vendaProduto.ProdutoID,
               (a, vendaProduto) => new { a, vendaProduto });

        var queryVenda = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        var marcasVendas = marcasVendasProduto.Join(queryVenda,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

        var queryCliente = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

        // Both date bounds are inclusive, so setting dataInicial equal to dataFinal keeps only
        // that day's sales.
        var marcasClientes = marcasVendas.Join(queryCliente,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente })
                    .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);   

        // a.a.a.marca walks back through the nested join rows to the brand. Because nothing is
        // grouped, the two-products example above yields two identical pairs here.
        return marcasClientes.Select(g => ((Entidade)g.a.a.a.marca, g.cliente));
    }

}
