/*
 * Describes the third product field as a selectable, filterable element for sales analysis,
 * reading everything from the shared in-memory database given to the constructor. The totals count
 * how many distinct field values appear across sales by joining products to sale items and, where
 * dates are given, to sales filtered by issue date. The grouping method goes from field values to
 * products to sale items and groups the sale items under each field value. Most queries take a
 * flag that chooses between the current filtered collections and the full collections.
 */
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo3 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Shared database instance. Every property and query reads from it, so results reflect its
        /// collections at the time of each call.
        /// </summary>
        private readonly global::ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;

        /// <summary>
        /// TipoBanco is fixed to ProdutoCampo3, so the empty-string branch is not reached here and
        /// the name always comes from the database's type description.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular((eTipo)TipoBanco) : "";
        public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural((eTipo)TipoBanco) : "";
        /// <summary>
        /// FindResource looks up the key on every access and throws if the key is absent from the
        /// application resources.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeProdutoCampo3");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeProdutoCampo3");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public eTipo? TipoBanco => eTipo.ProdutoCampo3;
        public eTipoSelecao TipoElemento => eTipoSelecao.ProdutoCampo3;
        /// <summary>
        /// Totals are counts shown with no decimals and group separators in the current culture, so
        /// 1234 becomes "1,234" under en-US. Averages keep three decimals.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => string.Format("{0:N0}", valor);
        public Func<double, string> FormatoMedia => valor => string.Format("{0:N3}", valor);
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;
        /// <summary>
        /// Access follows the Ativo flag of the database's type entry for this column. First throws
        /// InvalidOperationException if no such entry exists.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ProdutoCampo3).Ativo;
        public bool RankingInvertido => false;
        public string Descricao => "Informação atrelada ao produto";
        public string Sigla => NomePlural;
        
        public ProdutoCampo3(global::ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Returns the filtered field values by default and the full set when todasAsVendas is
        /// true.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            if (!todasAsVendas)
                return _virtualDatabase.ProdutosCampos3;
            else
            {
                return _virtualDatabase.TodosProdutosCampos3;
            }
        }

        /// <summary>
        /// Counts the field values in the filtered collection, whether or not any sale uses them.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.ProdutosCampos3.Count();
        }
        
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Counts distinct field values sold in the date range. Products are inner-joined to sale
        /// items on product ID, then to sales on sale ID, so products without sales drop out. For
        /// example, sales of products with field values 5, 5 and 7 give a result of 2.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos;

            // When todasAsVendas is false, all three sources are the out-of-period collections.
            // When it is true, all three switch to the full collections.
            if (!todasAsVendas)
                produtos = _virtualDatabase.ProdutosForaPeriodo;
            else
            {
                produtos = _virtualDatabase.TodosProdutos;
            }

            IEnumerable<VendaProduto> vendasProduto;

            if (!todasAsVendas)
                vendasProduto = _virtualDatabase.VendasProdutoForaPeriodo;
            else
            {
                var todasVendasProduto = _virtualDatabase.TodasVendasProduto;
                vendasProduto = todasVendasProduto;
            }

            var listaProdutoVenda = produtos.Join(
                    vendasProduto,
                    produto => produto.ID,
                    vendaProduto => vendaProduto.ProdutoID,
                    (produto, vendaProduto) => new { produto, vendaProduto });

            IEnumerable<Venda> vendas;

            if (!todasAsVendas)
                vendas = _virtualDatabase.VendasForaPeriodo;
            else
            {
                var todasVendas = _virtualDatabase.TodasVendas;
                vendas = todasVendas;
            }

            var produtosVendas = listaProdutoVenda.Join(
                    vendas,
                    produtoVenda => produtoVenda.vendaProduto.VendaID,
                    venda => venda.ID,
                    (produtoVenda, venda) => new { produtoVenda, venda });

            // Both bounds are inclusive, so a sale issued exactly on dataFinal is counted.
            var vendasPeriodo = produtosVendas.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);

            var tiposProduto = vendasPeriodo
                .Select(a => a.produtoVenda.produto.Campo3ID);

            // Distinct removes repeats that come from products sharing a field value or from a
            // product sold many times.
            return tiposProduto.Distinct().Count();
        }

        /// <summary>
        /// Counts distinct field values among the given sale items by matching their product IDs
        /// against the out-of-period products. The inner join drops items whose product is not in
        /// that collection.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var entidades = vendasProdutos
                .Join(
                    _virtualDatabase.ProdutosForaPeriodo,
                    vendaProduto => vendaProduto.ProdutoID,
                    produto => produto.ID,
                    (vendaProduto, produto) => produto.Campo3ID);

            return entidades.Distinct().Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Builds a map from each field value to the sale items of its products. Both joins are
        /// inner joins, so only field values with at least one sold product get a key.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            IEnumerable<global::ValraRen.VirtualDatabase.DataModel.ProdutoCampo3> produtosCampos3;
            
            if (!todasAsVendas)
                produtosCampos3 = _virtualDatabase.ProdutosCampos3;
            else
            {
                var todosProdutosCampos3 = _virtualDatabase.TodosProdutosCampos3;
                produtosCampos3 = todosProdutosCampos3;
            }

            IEnumerable<VirtualDatabase.DataModel.Produto> produtos;

            if (!todasAsVendas)
                produtos = _virtualDatabase.Produtos;
            else
            {
                var todosProdutos = _virtualDatabase.TodosProdutos;
                produtos = todosProdutos;
            }

            var listaProduto3Produto = produtosCampos3.Join(
                    produtos,
                    produtoCampo3 => produtoCampo3.ID,
                    produto => produto.Campo3ID,
                    (produtoCampo3, produto) => new { produtoCampo3, produto });

            IEnumerable<VendaProduto> vendasProduto;
            
            if (!todasAsVendas)
                vendasProduto = _virtualDatabase.VendasProduto;
            else
            {
                var todasVendasProduto = _virtualDatabase.TodasVendasProduto;
                vendasProduto = todasVendasProduto;
            }

            var listaProduto3VendaPeriodo = listaProduto3Produto.Join(
                    vendasProduto,
                    a => a.produto.ID,
                    vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new { a.produtoCampo3, vendaProduto });

            // GroupBy keys on the field value object itself, so the keys are unique and
            // ToDictionary meets no duplicates. Each value is the group's sale items, enumerated
            // lazily.
            return listaProduto3VendaPeriodo
                .GroupBy(a => a.produtoCampo3, a => a.vendaProduto)
                .Select(g => new
                {
                    ProdutoCampo3 = g.Key,
                    VendasProdutos = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.ProdutoCampo3, x => x.VendasProdutos);
        }

        /// <summary>
        /// Passes false for todasAsVendas to the three-argument overload.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
