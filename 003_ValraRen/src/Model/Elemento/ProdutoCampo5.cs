using ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Implementação de IElemento que representa a população dos Campos 5 de produtos (entidade virtual).
    /// Implementa também IElementoFiltro.
    /// </summary>
    public partial class ProdutoCampo5 : IElemento, IElementoFiltro
    {
        private readonly Database _virtualDatabase;

        /// <summary>
        /// Descreve o nome na forma singular do campo Campo5 de produto.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

        /// <summary>
        /// Descreve o nome na forma plural do campo Campo5 de produto.
        /// </summary>
        public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// Informa o ícone que identifica o campo.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeProdutoCampo5");

        /// <summary>
        /// Informa a cor que identifica o campo.
        /// </summary>
        public System.Windows.Media.SolidColorBrush Cor => (System.Windows.Media.SolidColorBrush)Application.Current.FindResource("CorIconeProdutoCampo5");

        /// <summary>
        /// Indica se a população do campo precisa ser carregada com a base do Histórico.
        /// </summary>
        public bool PermiteHistorico => true;

        /// <summary>
        /// Indica se o campo permite filtro de dados.
        /// </summary>
        public bool PermiteFiltroDados => true;

        /// <summary>
        /// Identifica o tipo da tabela Campo5 de produto.
        /// </summary>
        public eTipo? TipoBanco => eTipo.ProdutoCampo5;

        /// <summary>
        /// Identifica o tipo da constante.
        /// </summary>
        public ValraRen.Views.Controls.PopupSelecao.eTipoSelecao TipoElemento => ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.ProdutoCampo5;

        /// <summary>
        /// Função para extrair o número formatado para exibição na tabela de dispersão.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => $"{valor:N0}";

        /// <summary>
        /// Função para extrair o número formatado para exibição na tabela de dispersão.
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => $"{valor:N5}";

        /// <summary>
        /// Tipo de valor que a propriedade Valor do Produto possui.
        /// </summary>
        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;

        /// <summary>
        /// First throws when Tipos has no Campo5Produto entry, so that entry must be loaded before
        /// access is checked.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ProdutoCampo5).Ativo;

        public bool RankingInvertido => false;

        public string Descricao => "Informação atrelada ao produto";

        /// <summary>
        /// The abbreviation reuses the plural name, so it is empty whenever that name is.
        /// </summary>
        public string Sigla => NomePlural;

        public ProdutoCampo5(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Obtém a lista de ProdutoCampo5 já filtradas por regras do contexto.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            IEnumerable<Entidade> result;

            // false uses the collections already limited by the current context; true uses every
            // sale.
            if (todasAsVendas == false)
                result = _virtualDatabase.ProdutosCampos5;
            else
                result = _virtualDatabase.TodosProdutosCampos5;

            return result;

        }

        /// <summary>
        /// Counts every entry in ProdutosCampos5 with no date restriction, so values that were
        /// never sold are included too.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.ProdutosCampos5.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos;
            IEnumerable<VendaProduto> vendasProduto;
            IEnumerable<Venda> vendas;

            // With todasAsVendas false this reads the "ForaPeriodo" collections rather than the
            // ones GetVendasProdutosPorEntidade uses, so the two methods can see different rows
            // for the same flag.
            if (todasAsVendas == false)
            {
                produtos = _virtualDatabase.ProdutosForaPeriodo;
                vendasProduto = _virtualDatabase.VendasProdutoForaPeriodo;
                vendas = _virtualDatabase.VendasForaPeriodo;
            }
            else
            {
                produtos = _virtualDatabase.TodosProdutos;
                vendasProduto = _virtualDatabase.TodasVendasProduto;
                vendas = _virtualDatabase.TodasVendas;
            }

            var vendasProdutos = produtos.Join(
                vendasProduto,
                produto => produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (produto, vendaProduto) => new { produto, vendaProduto });

            // Counts distinct Campo5ID values among products sold with Emissao between dataInicial
            // and dataFinal, both ends inclusive. Three sold lines whose products carry Campo5 IDs
            // 4, 4 and 9 give 2.
            return vendasProdutos.Join(
                vendas,
                    a => a.vendaProduto.VendaID,
                    venda => venda.ID,
                    (a, venda) => new { a, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.a.produto.Campo5ID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// The vendas argument is never read; only the sold lines are matched against
        /// ProdutosForaPeriodo, so no date restriction applies here beyond what the caller already
        /// put in vendasProdutos.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendasProdutos
                .Join(_virtualDatabase.ProdutosForaPeriodo,
                    vendaProduto => vendaProduto.ProdutoID,
                    produto => produto.ID,
                    (vendaProduto, produto) => produto.Campo5ID)
                .Distinct()
                .Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            IEnumerable<ValraRen.VirtualDatabase.DataModel.ProdutoCampo5> produtoCampo5;
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos;
            IEnumerable<VendaProduto> vendasProduto;

            if (todasAsVendas == false)
            {
                produtoCampo5 = _virtualDatabase.ProdutosCampos5;
                produtos = _virtualDatabase.Produtos;
                vendasProduto = _virtualDatabase.VendasProduto;
            }
            else
            {
                produtoCampo5 = _virtualDatabase.TodosProdutosCampos5;
                produtos = _virtualDatabase.TodosProdutos;
                vendasProduto = _virtualDatabase.TodasVendasProduto;
            }

            // Inner joins: a Campo5 value with no product, or whose products have no sold line,
            // gets no dictionary key, and a sold line whose product is missing from produtos is
            // dropped.
            var vendasProdutos = produtoCampo5.Join(
                    produtos,
                    produtoCampo5 => produtoCampo5.ID,
                    produto => produto.Campo5ID,
                    (produtoCampo5, produto) => new { produtoCampo5, produto });

            return vendasProdutos.Join(
                    vendasProduto,
                    produtoCampo5 => produtoCampo5.produto.ID,
                    vendaProduto => vendaProduto.ProdutoID,
                    (produto, vendaProduto) => new { produto, vendaProduto })
                .GroupBy(x => x.produto.produtoCampo5, x => x.vendaProduto)
                .Select(g => new
                {
                    ProdutoCampo5 = g.Key,
                    VendasProdutos = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.ProdutoCampo5, x => x.VendasProdutos);
        }

        /// <summary>
        /// Only the date range is passed; the range overload with todasAsVendas is declared in
        /// another part of this partial class.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas: false);
        }
    }
}
