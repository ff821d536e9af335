using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase;
using DataModel = ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Implementação de BI para marcas.
    /// </summary>
    public partial class Marca : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Retorna um dicionário onde todas as DataModel.Marcas são chaves, e o valor correspondente é um iterador das DataModel.Venda.
        /// O conteúdo do que este método retorna corresponde às vendas já filtradas nos parametros em options
        /// </summary>
        public Dictionary<DataModel.Entidade, IEnumerable<DataModel.Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            // Sales and sale items are taken together from the options so the same filters and
            // date range apply to both before the join.
            var (vendas, vendasProduto) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);

            var marcas = options.GetTabela<DataModel.Marca>(_virtualDatabase);
            var produtos = options.GetTabela<DataModel.Produto>(_virtualDatabase);

            // Inner joins: a sale reaches a brand only through a sale item whose product belongs
            // to that brand. A sale with items from several products of one brand appears once per
            // item in that brand's value.
            IEnumerable<(DataModel.Marca marca, DataModel.Venda venda)> vendasPorMarca =
                from marca in marcas
                join produto in produtos on marca.ID equals produto.MarcaID
                join vendaProduto in vendasProduto on produto.ID equals vendaProduto.ProdutoID
                join venda in vendas on vendaProduto.VendaID equals venda.ID
                select (marca, venda);

            // Grouping keys on the Marca instance, so brands with no products or no sales never
            // appear as keys. Each value is a lazy grouping; it is not copied into a list here.
            return vendasPorMarca.GroupBy(row => row.marca, row => row.venda)
                .Select(g => new { Marca = g.Key, Vendas = g.Select(x => x)})
                .ToDictionary(x => (DataModel.Entidade)x.Marca, x => x.Vendas);
        }

        /// <summary>
        /// Retorna um dicionário onde todas as DataModel.Marcas são chaves, e o valor correspondente é um iterador das DataModel.Venda.
        /// </summary>
        public Dictionary<DataModel.Entidade, IEnumerable<DataModel.Venda>> GetVendasPorEntidade()
        {
            // Defaults to active records only, leaving out cancelled ones.
            return GetVendasPorEntidade(false);
        }

        /// <summary>
        /// Retorna um dicionário onde todas as DataModel.Marcas são chaves, e o valor correspondente é um iterador das DataModel.Venda.
        /// </summary>
        /// <param name="todasAsVendas">Considerar todas as vendas, inclusive as canceladas</param>
        public Dictionary<DataModel.Entidade, IEnumerable<DataModel.Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            // The flag selects the full or active table at each of the four steps; mixing them
            // would drop or keep cancelled rows inconsistently.
            var marcas = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.Marcas;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var marcaJoinProdutos = from marca in marcas
                                    join produto in produtos on marca.ID equals produto.MarcaID
                                    select new { marca, produto };
            var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            var marcaJoinProdutosJoinVendaProduto = from a in marcaJoinProdutos
                                                    join vendaProduto in vendasProduto on a.produto.ID equals vendaProduto.ProdutoID
                                                    select new { a, vendaProduto };

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var vendasPorMarca = from a in marcaJoinProdutosJoinVendaProduto
                                 join venda in vendas on a.vendaProduto.VendaID equals venda.ID
                                 select new { a.a.marca, venda };

            // The cast to Entidade lets callers treat brands like any other element. Duplicate
            // sales within a group are not removed.
            return vendasPorMarca.GroupBy(row => row.marca, row => row.venda)
                .Select(g => new { Marca = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (DataModel.Entidade)x.Marca, x => x.Vendas);
        }

        /// <summary>
        /// Retorna um dicionário com as marcas e suas respectivas vendas, considerando as datas inicial e final 
        /// </summary>
        /// <param name="dataInicial">Data Inicial</param>
        /// <param name="dataFinal">Data Final</param>
        public Dictionary<DataModel.Entidade, IEnumerable<DataModel.Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Only active sales are used; the date-range overload with the flag does the
            // filtering.
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
