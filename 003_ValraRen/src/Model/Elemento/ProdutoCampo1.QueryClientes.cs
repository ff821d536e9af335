/*
 * Lists each distinct pairing of a product field value with a client who bought a product carrying
 * it, by joining field values to products, then to sale lines, sales and finally clients. The
 * boolean overload picks which virtual database collections feed every join. The date-range
 * overload hands off to a three-argument overload with false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model
{
	namespace Elemento
	{
		public partial class ProdutoCampo1 : IElemento, IElementoFiltro
		{
			public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
			{
				IEnumerable<global::ValraRen.VirtualDatabase.DataModel.ProdutoCampo1> produtosCampos1 = todasAsVendas
																											 ? _virtualDatabase.TodosProdutosCampos1
																											 : _virtualDatabase.ProdutosCampos1;

				IEnumerable<global::ValraRen.VirtualDatabase.DataModel.Produto> produtos = todasAsVendas
																								   ? _virtualDatabase.TodosProdutos
																								   : _virtualDatabase.Produtos;

				// These are inner joins, so a field value with no product, sale line, sale or
				// client drops out.
				var produtosCampos1Produtos = from pc1 in produtosCampos1
								join p in produtos on pc1.ID equals p.Campo1ID
								select new { produtoCampo1 = pc1, produto = p };

				IEnumerable<global::ValraRen.VirtualDatabase.DataModel.VendaProduto> vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

				var produtosCampos1VendasProduto = from px in produtosCampos1Produtos
								join vp in vendasProduto on px.produto.ID equals vp.ProdutoID
								select new { px, vendaProduto = vp };

				IEnumerable<global::ValraRen.VirtualDatabase.DataModel.Venda> baseVendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

				var produtosCampos1Vendas = from pxvp in produtosCampos1VendasProduto
							   join v in baseVendas on pxvp.vendaProduto.VendaID equals v.ID
							   select new { pxvp, venda = v };

				IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

				var produtosCampos1Clientes = from vxc in produtosCampos1Vendas
							   join c in clientes on vxc.venda.ClienteID equals c.ID
							   select new { vxc, cliente = c };

				// Grouping collapses repeats. If a client bought two products with field value F
				// across three sales, the pair (F, client) appears once. The grouped sales are
				// never read.
				var queryGroupBy = from rvc in produtosCampos1Clientes
								   group rvc.vxc.venda by new
								   {
									   produtoCampo1 = rvc.vxc.pxvp.px.produtoCampo1,
									   cliente = rvc.cliente
								   };

				// The field value is cast to Entidade so the result fits the shared tuple shape.
				IEnumerable<(Entidade, VirtualDatabase.DataModel.Cliente)> query = queryGroupBy.Select((g) => (g.Key.produtoCampo1 as Entidade, g.Key.cliente));

				return query;
			}

			public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
			{
				// The date range and false are passed to the three-argument overload.
				return GetQueryClientes(dataInicial, dataFinal, false);
			}
		}
	}
}
