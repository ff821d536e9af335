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
    public partial class Grupo : IElemento, IElementoFiltro
    {
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;

        /// <summary>
        /// The null check returns an empty string when there is no type. Because `TipoBanco` is
        /// fixed to `eTipo.Grupo`, the lookup in the database always runs.
        /// </summary>
        public string NomeSingular => TipoBanco is null ? "" : _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value);
        public string NomePlural => TipoBanco is null ? "" : _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value);
        /// <summary>
        /// `FindResource` throws if the resource key is missing, so the icon and colour keys must
        /// exist in the application resources.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeGrupos");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeGrupos");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public eTipo? TipoBanco => eTipo.Grupo;
        public eTipoSelecao TipoElemento => eTipoSelecao.Grupo;
        /// <summary>
        /// Formats with the current culture and no decimals. In an en-US culture, 1234.5 becomes
        /// "1,235".
        /// </summary>
        public Func<double, string> FormatoTotal => valor => string.Format("{0:N0}", valor);
        /// <summary>
        /// Uses two decimals. In an en-US culture, 1234.5 becomes "1,234.50".
        /// </summary>
        public Func<double, string> FormatoMedia => valor => string.Format("{0:N2}", valor);

        public Type Type => typeof(Int32);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;

        /// <summary>
        /// Re-evaluated on each access. `First` throws if no type entry has `TipoColuna` equal to
        /// `Grupo`.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Grupo).Ativo;
        public bool RankingInvertido => false;

        public string Descricao => "Informação atrelada ao produto";

        public string Sigla => NomePlural;

        public Grupo(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.Grupos;
        }

        public double GetTotal()
        {
            // Counts the group rows themselves, with no date or sales filtering.
            return _virtualDatabase.Grupos.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Pairs products with their sale items by product ID, then joins sales by sale ID. It
        /// keeps sales whose `Emissao` falls inclusively within the range and counts distinct
        /// `GrupoID` values. Example: in-range sales of products from groups 3, 3 and 7 give 2.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtosVendaProduto = (todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo,
                              produto => produto.ID,
                              vendaProduto => vendaProduto.ProdutoID,
                              (produto, vendaProduto) => new { produto, vendaProduto });

            return (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo)
                .Join(produtosVendaProduto,
                      venda => venda.ID,
                      a => a.vendaProduto.VendaID,
                      (venda, a) => new { a, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.a.produto.GrupoID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// Counts distinct `GrupoID` among the given sale items. Items whose product is absent from
        /// `ProdutosForaPeriodo` are dropped by the inner join.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendasProdutos
                .Join(_virtualDatabase.ProdutosForaPeriodo,
                      vendaProduto => vendaProduto.ProdutoID,
                      produto => produto.ID,
                      (vendaProduto, produto) => new { vendaProduto, produto })
                .Select(a => a.produto.GrupoID)
                .Distinct()
                .Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Joins groups to products and then to sale items. Groups with no products or no sold
        /// items are left out of the dictionary. `GroupBy` produces one key per group, so
        /// `ToDictionary` gets no duplicate keys. Example: group A with products P1 and P2, each
        /// sold twice, maps to four sale items.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            return (todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.Grupos)
                .Join(todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos,
                      grupo => grupo.ID,
                      produto => produto.GrupoID,
                      (grupo, produto) => new { grupo, produto })
                .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto,
                      a => a.produto.ID,
                      vendaProduto => vendaProduto.ProdutoID,
                      (a, vendaProduto) => new { a, vendaProduto })
                .GroupBy(a => a.a.grupo,
                         a => a.vendaProduto)
                .Select(g => new
                {
                    grupo = g.Key,
                    vendasProdutos = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.grupo, x => x.vendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
