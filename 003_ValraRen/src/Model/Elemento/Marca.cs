/*
 * Supplies the brand dimension for reporting. Display names come from the shared Database's type
 * descriptions, and the icon and colour come from application resources. Counts and groupings are
 * built with LINQ joins over the Database's brand, product, sale and sale-item collections. Each
 * todasAsVendas flag switches a query between the default collections and the "Todas" collections,
 * and overloads without the flag pass false.
 */
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public partial class Marca : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Set once by the constructor; every data-backed member reads its collections from this
        /// instance.
        /// </summary>
        private readonly Database _virtualDatabase;

        public string NomeSingular
        {
            get
            {
                // TipoBanco is fixed to eTipo.Marca in this class, so the description lookup is
                // what runs; the empty string covers a null type.
                if (TipoBanco != null)
                    return _virtualDatabase.DescricaoTipoSingular((eTipo)TipoBanco);
                else
                    return "";
            }
        }

        public string NomePlural
        {
            get
            {
                if (TipoBanco != null)
                    return _virtualDatabase.DescricaoTipoPlural((eTipo)TipoBanco);
                else
                    return "";
            }
        }

        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeMarcas");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeMarcas");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public eTipo? TipoBanco => eTipo.Marca;
        public eTipoSelecao TipoElemento => eTipoSelecao.Marca;
        /// <summary>
        /// N0 rounds to a whole number with group separators, and N2 keeps two decimals; both
        /// follow the current culture.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);
        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;
        /// <summary>
        /// First throws if no Tipos entry has TipoColuna Marca; otherwise access mirrors that
        /// entry's Ativo flag.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Marca).Ativo;
        public bool RankingInvertido => false;
        public string Descricao => "Informação atrelada ao produto";
        /// <summary>
        /// The abbreviation is simply the plural description.
        /// </summary>
        public string Sigla => NomePlural;

        public Marca(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            if (!todasAsVendas)
                return _virtualDatabase.Marcas;

            return _virtualDatabase.TodasMarcas;
        }

        public double GetTotal()
        {
            // Counts every entry in Marcas, with no date filter applied.
            return _virtualDatabase.Marcas.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Chains products to sale items by product ID and then to sales by sale ID. It keeps
            // sales whose Emissao falls inclusively between the two dates and counts distinct
            // brand IDs. For example, three matching sales of products of brand 5 and one of brand
            // 7 give 2.
            var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
            var produtosVendasProduto = produtos
                .Join(
                    !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto,
                    produto => produto.ID,
                    vendaProduto => vendaProduto.ProdutoID,
                    (produto, vendaProduto) => new { produto, vendaProduto }
                );
            var marcasVendasProduto = produtosVendasProduto
                .Join(
                    !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas,
                    a => a.vendaProduto.VendaID,
                    venda => venda.ID,
                    (a, venda) => new { a, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.a.produto.MarcaID)
                .Distinct();

            return marcasVendasProduto.Count();
        }

        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Only sale items whose product is found in ProdutosForaPeriodo contribute, and brands
            // repeated across items count once.
            return vendasProdutos
                .Join(
                    _virtualDatabase.ProdutosForaPeriodo,
                    vendaProduto => vendaProduto.ProdutoID,
                    produto => produto.ID,
                    (vendaProduto, produto) => produto.MarcaID
                )
                .Distinct()
                .Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade() => GetVendasProdutosPorEntidade(false);
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var marcas = !todasAsVendas ? _virtualDatabase.Marcas : _virtualDatabase.TodasMarcas;
            var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
            // Inner join: products without a matching brand are dropped here.
            var produtosMarca = marcas.Join(
                produtos,
                marca => marca.ID,
                produto => produto.MarcaID,
                (marca, produto) => new { marca, produto }
            );

            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;
            // A second inner join means brands with no sale items never appear as dictionary keys.
            // Each brand's value holds one entry per matching sale item.
            var vendasProdutosPorMarca = produtosMarca
                .Join(
                    vendasProdutos,
                    a => a.produto.ID,
                    vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new { a, vendaProduto }
                )
                .GroupBy(a => a.a.marca, x => x.vendaProduto)
                .Select(g => new { Marca = g.Key, VendasProdutos = g.Select(x => x) });

            // GroupBy and ToDictionary both use default equality on the brand object, so the keys
            // are already unique and the dictionary cannot hit a duplicate key.
            return vendasProdutosPorMarca.ToDictionary(x => (Entidade)x.Marca, x => x.VendasProdutos);
        }

        /// <summary>
        /// Forwards with todasAsVendas set to false.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
    }
}
