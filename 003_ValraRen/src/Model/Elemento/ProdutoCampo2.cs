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
    public partial class ProdutoCampo2 : IElemento, IElementoFiltro
    {
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
        /// <summary>
        /// TipoBanco always returns a value here, so the empty-string branch is never taken in this
        /// class.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular((eTipo)TipoBanco) : "";
        public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural((eTipo)TipoBanco) : "";
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeProdutoCampo2");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeProdutoCampo2");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public eTipo? TipoBanco => eTipo.ProdutoCampo2;
        public eTipoSelecao TipoElemento => eTipoSelecao.ProdutoCampo2;
        /// <summary>
        /// Totals use N0, a whole number with group separators (1234 shows as "1,234" in an English
        /// culture), while averages keep two decimals with N2.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => string.Format("{0:N0}", valor);
        public Func<double, string> FormatoMedia => valor => string.Format("{0:N2}", valor);
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;
        /// <summary>
        /// First throws if the registry holds no ProdutoCampo2 entry; otherwise access follows that
        /// entry's Ativo flag.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ProdutoCampo2).Ativo;
        public bool RankingInvertido => false;
        public string Descricao => "Informação atrelada ao produto";
        public string Sigla => NomePlural;

        public ProdutoCampo2(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return !todasAsVendas ? _virtualDatabase.ProdutosCampos2 : _virtualDatabase.TodosProdutosCampos2;
        }

        public double GetTotal()
        {
            // Counts field entities in ProdutosCampos2 whether or not any of them appear in a
            // sale.
            return _virtualDatabase.ProdutosCampos2.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Joins products to sale lines by product ID, then to sales by sale ID. It keeps sales
        /// whose Emissao lies within the inclusive range and counts distinct Campo2ID values. For
        /// example, in-range lines whose products carry Campo2ID 5, 5 and 7 give 2.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            var produtos = !todasVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
            var vendasProduto = !todasVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;
            var produtosVendasProdutos = produtos.Join(vendasProduto, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });
            var vendas = !todasVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            var valores = produtosVendasProdutos.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda }).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal).Select(a => a.a.produto.Campo2ID);
            var distintos = valores.Distinct();
            return distintos.Count();
        }

        /// <summary>
        /// Counts distinct Campo2ID among the products that the given sale lines reference, matched
        /// only against ProdutosForaPeriodo. A line whose product is missing there adds nothing,
        /// and an empty list gives 0.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendasProdutos.Join(_virtualDatabase.ProdutosForaPeriodo, vendaProduto => vendaProduto.ProdutoID, produto => produto.ID, (vendaProduto, produto) => produto.Campo2ID).Distinct().Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Links field entities to products through Campo2ID, then to sale lines through product
        /// ID, and groups the lines per field entity. A field value with no sold product gets no
        /// key, so the result can hold fewer entries than GetEntidades returns.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var produtosCampos2 = !todasAsVendas ? _virtualDatabase.ProdutosCampos2 : _virtualDatabase.TodosProdutosCampos2;
            var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
            var produtosAssociados = produtosCampos2.Join(produtos, produtoCampo2 => produtoCampo2.ID, produto => produto.Campo2ID, (produtoCampo2, produto) => new { produtoCampo2, produto });
            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;
            var vendasProdutosAssociados = produtosAssociados.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });
            return vendasProdutosAssociados.GroupBy(a => a.a.produtoCampo2, x => x.vendaProduto).Select(g => new { ProdutoCampo2 = g.Key, VendasProdutos = g.Select(x => x) }).ToDictionary(x => (Entidade)x.ProdutoCampo2, x => x.VendasProdutos);
        }

        /// <summary>
        /// Passes false for the all-sales flag.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
