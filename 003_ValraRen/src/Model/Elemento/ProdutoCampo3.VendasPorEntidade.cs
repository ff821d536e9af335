/*
 * Groups sales by ProdutoCampo3 row, mapping each row to the Venda records that sold one of its
 * products. Each overload runs the same inner-join chain (ProdutoCampo3 to Produto by Campo3ID,
 * then VendaProduto by ProdutoID, then Venda by VendaID) and groups by the ProdutoCampo3 row. The
 * overloads differ only in where the four tables come from: a ConsultaBancoOptions, or the
 * _virtualDatabase collections picked by a flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using ClosedXML.Excel;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using System.Windows;
using System.Windows.Input;
using Autofac;
using Serilog;
using ValraRen.Services;
using ValraRen.Helpers;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo3 : IElemento, IElementoFiltro
{
    /// <summary>
    /// Because every join is an inner join, a ProdutoCampo3 whose products were never sold gets no
    /// key. A sale appears once per matching VendaProduto row. For example, a sale holding two
    /// products of the same ProdutoCampo3 is listed twice in that row's sequence.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        var (vendas, vendasProduto) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);
        var produtos = options.GetTabela<VirtualDatabase.DataModel.Produto>(_virtualDatabase);

        var indexado =
            from produtoCampo3 in options.GetTabela<ValraRen.VirtualDatabase.DataModel.ProdutoCampo3>(_virtualDatabase)
            join produto in produtos on produtoCampo3.ID equals produto.Campo3ID
            select new
            {
                produtoCampo3 = produtoCampo3,
                produto = produto
            } into a
            join vendaProduto in vendasProduto on a.produto.ID equals vendaProduto.ProdutoID
            select new
            {
                a = a,
                vendaProduto = vendaProduto
            } into a
            join venda in vendas on a.vendaProduto.VendaID equals venda.ID
            select new
            {
                venda = a,
                venda1 = venda
            };

        // Each key is a ProdutoCampo3 row, and only the Venda part of each joined row is kept as a
        // value.
        return indexado
            .GroupBy(a => a.venda.a.produtoCampo3, a => a.venda1)
            .Select(g => new
            {
                ProdutoCampo3 = g.Key,
                Vendas = g.Select(x => x)
            })
            .ToDictionary(x => x.ProdutoCampo3 as Entidade, x => x.Vendas);
    }

	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() => GetVendasPorEntidade(false);

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasPorEntidade(dataInicial, dataFinal, false);

	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) =>
		(from produtoCampo3 in !todasAsVendas ? _virtualDatabase.ProdutosCampos3 : _virtualDatabase.TodosProdutosCampos3
		 join produto in !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos on
			produtoCampo3.ID equals produto.Campo3ID
		 select new
		 {
			 produtoCampo3 = produtoCampo3,
			 produto = produto
		 } into a
		 join vendaProduto in !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto on
			a.produto.ID equals vendaProduto.ProdutoID
		 select new
		 {
			 a = a,
			 vendaProduto = vendaProduto
		 } into a
		 join venda in !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas on
			a.vendaProduto.VendaID equals venda.ID
		 select new
		 {
			 venda = a,
			 venda1 = venda
		 }).GroupBy(a => a.venda.a.produtoCampo3,
			a => a.venda1)
		.Select(g => new
		{
			ProdutoCampo3 = g.Key,
			Vendas = g.Select(x => x)
		})
		.ToDictionary(x => x.ProdutoCampo3 as Entidade, x => x.Vendas);
}
