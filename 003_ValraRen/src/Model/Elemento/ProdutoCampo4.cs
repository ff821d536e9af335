using ValraRen.Helpers;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {
        private readonly Database _virtualDatabase;

        /// <summary>
        /// TipoBanco is always ProdutoCampo4 here, so the empty-string branch is never taken.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeProdutoCampo4");

        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeProdutoCampo4");

        public bool PermiteHistorico => true;

        public bool PermiteFiltroDados => true;

        public eTipo? TipoBanco => eTipo.ProdutoCampo4;

        public eTipoSelecao TipoElemento => eTipoSelecao.ProdutoCampo4;

        /// <summary>
        /// Uses current-culture formatting: N0 rounds to a whole number with group separators, and
        /// N36 keeps four decimals.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => string.Format("{0:N0}", valor);

        public Func<double, string> FormatoMedia => valor => string.Format("{0:N4}", valor);

        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;

        /// <summary>
        /// First throws InvalidOperationException if Tipos has no entry whose TipoColuna is
        /// ProdutoCampo4.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ProdutoCampo4).Ativo;

        public bool RankingInvertido => false;

        public string Descricao => "Informação atrelada ao produto";

        public string Sigla => NomePlural;

        public ProdutoCampo4(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            if (!todasAsVendas)
                return _virtualDatabase.ProdutosCampos4;
            else
                return _virtualDatabase.TodosProdutosCampos4;
        }

        public double GetTotal()
        {
            // Counts the entities in ProdutosCampos4 and does not look at any sales.
            return _virtualDatabase.ProdutosCampos4.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // All three sources switch together on the flag, so the joins below never mix filtered
            // and full collections.
            var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            // An inner join, so sale lines whose ProdutoID matches no product are dropped.
            var produtosVendasProdutos = produtos
                .Join(
                    vendasProdutos,
                    produto => produto.ID,
                    vendaProduto => vendaProduto.ProdutoID,
                    (produto, vendaProduto) => new { produto, vendaProduto });

            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            // Both date bounds are inclusive. Distinct makes products that share a field count
            // once; for example, three sale lines for products with Campo4ID 5, 5 and 7 give a
            // total of 2.
            return produtosVendasProdutos
                .Join(
                    vendas,
                    a => a.vendaProduto.VendaID,
                    venda => venda.ID,
                    (a, venda) => new { a, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.a.produto.Campo4ID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// Only the given sale lines are matched against ProdutosForaPeriodo, and the result is the
        /// number of distinct Campo4ID values among the matched products.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendasProdutos.Join(
                _virtualDatabase.ProdutosForaPeriodo,
                    vendaProduto => vendaProduto.ProdutoID,
                    produto => produto.ID,
                    (vendaProduto, produto) => produto.Campo4ID
                ).Distinct().Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var produtos = !todasAsVendas ? _virtualDatabase.ProdutosCampos4 : _virtualDatabase.TodosProdutosCampos4;
            // Links each field entity to every product whose Campo4ID equals its ID. Entities with
            // no products drop out here.
            var produtosCampos4Produtos = produtos
                .Join(
                    !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos,
                    produtoCampo4 => produtoCampo4.ID,
                    produto => produto.Campo4ID,
                    (produtoCampo4, produto) => new { produtoCampo4, produto });

            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            // Groups by the entity object, so each entity becomes one dictionary key. Entities
            // with no matching sale lines are left out of the result, not mapped to an empty
            // sequence.
            return vendasProdutos
                .Join(
                    produtosCampos4Produtos,
                    vendaProduto => vendaProduto.ProdutoID,
                    a => a.produto.ID,
                    (vendaProduto, a) => new { vendaProduto, a }
                )
                .GroupBy(g => g.a.produtoCampo4)
                .Select(g => new
                {
                    ProdutoCampo4 = g.Key,
                    VendasProdutos = g.Select(x => x.vendaProduto)
                }).ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
