using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento;

public partial class Linha : IElemento, IElementoFiltro
{
    private readonly Database _virtualDatabase;
    /// <summary>
    /// The empty-string branch applies only when TipoBanco has no value; here TipoBanco is always
    /// eTipo.Linha, so the description always comes from the database.
    /// </summary>
    public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : string.Empty;
    public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : string.Empty;
    /// <summary>
    /// FindResource throws if the key is missing, and the cast fails if the resource under that key
    /// has a different type.
    /// </summary>
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeLinhas");
    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeLinhas");
    public bool PermiteHistorico => true;
    public bool PermiteFiltroDados => true;
    public eTipo? TipoBanco => eTipo.Linha;
    public eTipoSelecao TipoElemento => eTipoSelecao.Linha;
    public Func<double, string> FormatoTotal => valor => $"{valor:N0}";
    public Func<double, string> FormatoMedia => valor => $"{valor:N2}";
    public Type Type => typeof(int);
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeProduto;
    /// <summary>
    /// First throws InvalidOperationException when no type entry has TipoColuna equal to Linha;
    /// otherwise access follows that entry's Ativo flag.
    /// </summary>
    public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Linha).Ativo;
    public bool RankingInvertido => false;
    public string Descricao => "Informação atrelada ao produto";
    public string Sigla => NomePlural;

    public Linha(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
    {
        return !todasAsVendas ? (IEnumerable<Entidade>)_virtualDatabase.Linhas : _virtualDatabase.TodasLinhas;
    }

    /// <summary>
    /// Counts Linha entities in the reduced set without any date filter, unlike the dated
    /// overloads.
    /// </summary>
    public double GetTotal() => _virtualDatabase.Linhas.Count();

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotal(dataInicial, dataFinal, false);
    }
    /// <summary>
    /// Counts distinct LinhaID values among products sold in sales whose Emissao falls in the
    /// inclusive range. For example, three in-range sale items for products with LinhaID 5, 5 and 7
    /// give 2.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
        var vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;
        var vendasCompletas = produtos.Join(
            vendasProduto,
            produto => produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (produto, vendaProduto) => new { produto, vendaProduto });

        var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
        
        // Inner joins drop sale items whose product or sale is absent from the chosen collections,
        // so those items never count toward the total.
        return vendasCompletas.Join(
                vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .Select(a => a.a.produto.LinhaID)
            .Distinct()
            .Count();
    }

    /// <summary>
    /// Only vendasProdutos drives the result: its items are joined to ProdutosForaPeriodo, and
    /// distinct LinhaID values are counted.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return vendasProdutos
            .Join(_virtualDatabase.ProdutosForaPeriodo,
            vendaProduto => vendaProduto.ProdutoID,
            produto => produto.ID,
            (vendaProduto, produto) => produto.LinhaID)
        .Distinct()
        .Count();
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
    {
        return GetVendasProdutosPorEntidade(false);
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
    {
        var linhas = !todasAsVendas ? _virtualDatabase.Linhas : _virtualDatabase.TodasLinhas;
        var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
        // Both joins are inner joins, so a line with no products, or whose products have no sale
        // items, is absent from the resulting dictionary.
        var linhasProdutos = linhas.Join(
                produtos,
                linha => linha.ID,
                produto => produto.LinhaID,
                (linha, produto) => new { linha, produto });

        var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

        var linhaVendasProdutos =
            linhasProdutos.Join(
                vendasProdutos,
                linhaProduto => linhaProduto.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (linhaProduto, vendaProduto) => new { linhaProduto, vendaProduto })
            .GroupBy(x => x.linhaProduto.linha, x => x.vendaProduto);

        Dictionary<Entidade, IEnumerable<VendaProduto>> retorno = linhaVendasProdutos.Select(g => new
        {
            Linha = g.Key,
            VendasProdutos = g.Select(x => x)
        })
       .ToDictionary(x => (Entidade)x.Linha, x => x.VendasProdutos);
        return retorno;
    }

    /// <summary>
    /// Forwards with todasAsVendas set to false, matching the other short overloads.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
    }
}
