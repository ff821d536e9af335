using ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Helpers;
using ValraRen.Views.Controls;
using System.Windows;
using System.Windows.Media;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo1 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Supplies every collection and type description this element uses, so results follow
        /// whatever the database holds at call time.
        /// </summary>
        private readonly Database _virtualDatabase;

        /// <summary>
        /// TipoBanco always returns a value here, so the empty-string branch is not taken.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue
            ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value)
            : "";

        public string NomePlural => TipoBanco.HasValue
            ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value)
            : "";

        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeProdutoCampo1");

        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeProdutoCampo1");

        public bool PermiteHistorico => true;

        public bool PermiteFiltroDados => true;

        public eTipo? TipoBanco => eTipo.ProdutoCampo1;

        public eTipoSelecao TipoElemento => eTipoSelecao.ProdutoCampo1;

        /// <summary>
        /// Uses the current culture; in en-US, 1234.6 becomes "1,235", and FormatoMedia's N2 gives
        /// "1,234.60".
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);

        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);

        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;

        /// <summary>
        /// First throws when Tipos has no entry for this column type, so that entry must exist
        /// before access is checked.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ProdutoCampo1).Ativo;

        public bool RankingInvertido => false;

        public String Descricao => "Informação atrelada ao produto";

        /// <summary>
        /// The abbreviation is the same text as the plural name.
        /// </summary>
        public String Sigla => NomePlural;

        public ProdutoCampo1(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas
              ? _virtualDatabase.TodosProdutosCampos1
              : _virtualDatabase.ProdutosCampos1;
        }

        /// <summary>
        /// Counts attribute entities directly, with no date filter and regardless of whether they
        /// appear in any sale.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.ProdutosCampos1.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Joins products to sale lines on product ID, then to sales on sale ID, and counts the
        /// distinct Campo1ID values sold in the date range.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtos = todasAsVendas
                ? _virtualDatabase.TodosProdutos
                : _virtualDatabase.ProdutosForaPeriodo;

            var vendasProdutos = todasAsVendas
                ? _virtualDatabase.TodasVendasProduto
                : _virtualDatabase.VendasProdutoForaPeriodo;

            // Inner join, so products without sale lines, and sale lines whose product is missing,
            // drop out.
            var produtosEVendaProdutos = produtos.Join(
               vendasProdutos,
               produto => produto.ID,
               vendaProduto => vendaProduto.ProdutoID,
               (produto, vendaProduto) => new
               {
                   produto,
                   vendaProduto
               });

            var vendas = todasAsVendas
                ? _virtualDatabase.TodasVendas
                : _virtualDatabase.VendasForaPeriodo;

            var produtosEVendas = produtosEVendaProdutos.Join(
            vendas,
            a => a.vendaProduto.VendaID,
            venda => venda.ID,
            (a, venda) => new
            {
                a,
                venda
            });

            // Both bounds are inclusive; for example, lines for products A and B with Campo1ID 5
            // and C with 7, all in range, give 2.
            return produtosEVendas
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.a.produto.Campo1ID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// Counts distinct Campo1ID over the given sale lines, matched against ProdutosForaPeriodo;
        /// lines whose product is not in that collection are not counted.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var produtosEVendas = vendasProdutos.Join(
                _virtualDatabase.ProdutosForaPeriodo,
                vendaProduto => vendaProduto.ProdutoID,
                produto => produto.ID,
                (vendaProduto, produto) => new
                {
                    produto.Campo1ID
                });

            return produtosEVendas
                .Select(a => { return a.Campo1ID; })
                .Distinct()
                .Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            // Uses the narrower collections.
            return GetVendasProdutosPorEntidade(false);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var produtoCampos1 = todasAsVendas
                ? _virtualDatabase.TodosProdutosCampos1
                : _virtualDatabase.ProdutosCampos1;

            var produtos = todasAsVendas
                ? _virtualDatabase.TodosProdutos
                : _virtualDatabase.Produtos;

            // Links each attribute entity to its products through Campo1ID; entities with no
            // products are dropped by the inner join.
            var produtosEProdutoCampo1 = produtoCampos1.Join(
               produtos,
               produtoCampo1 => produtoCampo1.ID,
               produto => produto.Campo1ID,
               (produtoCampo1, produto) => new
               {
                   produtoCampo1,
                   produto
               });

            var vendasProdutos = todasAsVendas
                ? _virtualDatabase.TodasVendasProduto
                : _virtualDatabase.VendasProduto;

            // Another inner join, so an entity with no sale lines gets no key in the result rather
            // than an empty sequence.
            return produtosEProdutoCampo1.Join(
                vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new
                {
                    a.produtoCampo1,
                    vendaProduto
                })
              .GroupBy(
                  a => a.produtoCampo1,
                  a => a.vendaProduto,
                  (key, g) => new { ProdutoCampo1 = key, VendasProdutos = g.Select(x => x) })
              .ToDictionary(x => x.ProdutoCampo1 as Entidade, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes todasAsVendas as false, so the date-range version works on the narrower
            // collections.
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
