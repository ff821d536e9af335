/*
 * Builds lazy LINQ queries that pair each sales line (VendaProduto) with the Grupo its product
 * belongs to. The joins run in a chain: grupos to produtos by GrupoID, produtos to sales lines by
 * ProdutoID, then sales lines to sales by VendaID. All joins are inner, so a line whose product,
 * group or sale is missing from its source is dropped, and duplicate IDs multiply the rows.
 * Nothing runs until the result is enumerated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{

   partial class Grupo
   {

      #region Virtual database


      public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
      {
         // One flag switches all four sources together, so the chain joins either the full
         // collections or only the ForaPeriodo ones.
         IEnumerable<ValraRen.VirtualDatabase.DataModel.Grupo> gruposFonte = todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.GruposForaPeriodo;
         IEnumerable<ValraRen.VirtualDatabase.DataModel.Produto> produtosFonte = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
         var queryElementoProduto = gruposFonte
            .Join(produtosFonte,
               grupo => grupo.ID,
               produto => produto.GrupoID,
               (grupo, produto) => new { grupo, produto });
         IEnumerable<VendaProduto> vendasProdutosFonte = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
         var queryElementoProdutoVendaProduto = queryElementoProduto
            .Join(vendasProdutosFonte,
               a => a.produto.ID,
               vendaProduto => vendaProduto.ProdutoID,
               (a, vendaProduto) => new { elementoProduto = a, vendaProduto });
         IEnumerable<Venda> vendasFonte = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

         return queryElementoProdutoVendaProduto
            .Join(vendasFonte,
               a => a.vendaProduto.VendaID,
               venda => venda.ID,
               (a, venda) => new { elementoProdutoVendaProduto = a, venda })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .Select(a => ((Entidade)a.elementoProdutoVendaProduto.elementoProduto.grupo, a.elementoProdutoVendaProduto.vendaProduto));
      }

      /// <summary>
      /// No date filter here: the caller's vendas and vendasProdutos decide which sales count,
      /// while grupos and produtos always come from the ForaPeriodo sources.
      /// </summary>
      public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
      {
         var queryElementoProduto = _virtualDatabase.GruposForaPeriodo
            .Join(_virtualDatabase.ProdutosForaPeriodo,
               grupo => grupo.ID,
               produto => produto.GrupoID,
               (grupo, produto) => new { grupo, produto });
         var queryElementoProdutoVendaProduto = queryElementoProduto
            .Join(vendasProdutos,
               a => a.produto.ID,
               vendaProduto => vendaProduto.ProdutoID,
               (a, vendaProduto) => new { elementoProduto = a, vendaProduto });

         return queryElementoProdutoVendaProduto
            .Join(vendas,
               a => a.vendaProduto.VendaID,
               venda => venda.ID,
               (a, venda) => ((Entidade)a.elementoProduto.grupo, a.vendaProduto));
      }

      public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
      {
         // Delegates to the overload that takes a bool, passing false.
         return GetQueryClientes(false);
      }

      #endregion

   }

}
