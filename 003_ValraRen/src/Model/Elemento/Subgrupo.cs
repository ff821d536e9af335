using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento
{
    public partial class Subgrupo : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Supplied once at construction; every member reads its collections at call time, so
        /// results follow whatever the database holds then.
        /// </summary>
        private readonly Database _virtualDatabase;

        /// <summary>
        /// TipoBanco is fixed to Subgrupo below, so the empty-string branch is never taken here.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";
        /// <summary>
        /// Application.FindResource throws if the key is not found in the application's resources.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeSubgrupos");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeSubgrupos");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public eTipo? TipoBanco => eTipo.Subgrupo;
        public eTipoSelecao TipoElemento => eTipoSelecao.Subgrupo;

        /// <summary>
        /// N0 rounds to whole numbers with group separators, e.g. 1234.6 becomes "1,235" under an
        /// English culture.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);
        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;
        public bool RankingInvertido => false;
        /// <summary>
        /// First throws InvalidOperationException when Tipos has no entry whose TipoColuna is
        /// Subgrupo.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Subgrupo).Ativo;
        public string Descricao => "Informação atrelada ao produto";
        public string Sigla => NomePlural;

        public Subgrupo(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            if (todasAsVendas)
                return _virtualDatabase.TodosSubgrupos;

            return _virtualDatabase.Subgrupos;
        }

        /// <summary>
        /// Counts entries of Subgrupos directly, whether or not they have sales.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.Subgrupos.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Products are joined to sale lines by product ID, then to sales by VendaID. Only sales
        /// whose Emissao lies in the inclusive date range are kept, and distinct SubgrupoID values
        /// are counted. Example: in-range lines for products in subgroups 3, 3 and 5 give 2. When
        /// the flag is false the ForaPeriodo collections are used, so the date filter here is the
        /// only period restriction.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            var produtosEVendas = produtos.Join(vendasProdutos,
                                                produto => produto.ID,
                                                vendaProduto => vendaProduto.ProdutoID,
                                                (produto, vendaProduto) => (produto, vendaProduto));

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var totalSubgrupos = produtosEVendas.Join(vendas,
                                                      a => a.vendaProduto.VendaID,
                                                      venda => venda.ID,
                                                      (a, venda) => (a.produto, a.vendaProduto, venda))
                                                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                                .Select(a => a.produto.SubgrupoID)
                                                .Distinct()
                                                .Count();

            return totalSubgrupos;
        }

        /// <summary>
        /// Sale lines whose ProdutoID has no match in ProdutosForaPeriodo are dropped by the inner
        /// join before distinct subgroup IDs are counted.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var result = vendasProdutos.Join(_virtualDatabase.ProdutosForaPeriodo,
                                             vendaProduto => vendaProduto.ProdutoID,
                                             produto => produto.ID,
                                             (vendaProduto, produto) => produto.SubgrupoID)
                .Distinct()
                .Count();

            return result;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Both joins are inner joins, so a subgroup with no products, or whose products have no
        /// sale lines, gets no key in the result.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var subgrupos = todasAsVendas ? _virtualDatabase.TodosSubgrupos : _virtualDatabase.Subgrupos;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var subgruposEProdutos = subgrupos.Join(produtos,
                                              subgrupo => subgrupo.ID,
                                              produto => produto.SubgrupoID,
                                              (subgrupo, produto) =>
                                              (subgrupo, produto));
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            return subgruposEProdutos.Join(vendasProdutos,
                                    a => a.produto.ID,
                                    vendaProduto => vendaProduto.ProdutoID,
                                    (a, vendaProduto) => (a.subgrupo, vendaProduto))
                               .GroupBy(a => a.subgrupo, a => a.vendaProduto)
                               .Select(g => (entidade: (Entidade)g.Key, vendasProdutos: (IEnumerable<VendaProduto>)(g.Select(x => x))))
                               .ToDictionary(x => x.entidade, x => x.vendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
