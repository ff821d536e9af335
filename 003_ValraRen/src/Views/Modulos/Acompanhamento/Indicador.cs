using ValraRen.Views.Controls.PopupSelecao;
using System.Windows.Media;
using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Acompanhamento;

/// <summary>
/// Record equality compares every member, and brushes and images compare by reference.
/// </summary>
public record Indicador(string Titulo, SolidColorBrush Cor, Brush CorFundo, ImageSource Imagem, string ValorFormatado, float Evolucao, string ValorDiaAnteriorFormatado, string Descricao, eTipoSelecao TipoSelecao, string Categoria, bool ExibeCategoria, string DescricaoClick)
{
    /// <summary>
    /// The element's indicator for a period against the period it is compared with, as the day's
    /// summary builds it: plural name, colour, total, change and the previous total.
    /// </summary>
    public Indicador(IElemento elemento, Database database, List<Venda> vendas, List<VendaProduto> vendasProdutos, List<Venda> vendasAnteriores, List<VendaProduto> vendasProdutosAnteriores)
        : this(elemento, elemento.GetTotal(vendas, vendasProdutos), elemento.GetTotal(vendasAnteriores, vendasProdutosAnteriores))
    {
    }

    private Indicador(IElemento elemento, double valor, double valorAnterior)
        : this(elemento.NomePlural, elemento.Cor, elemento.Cor.ApplyOpacity(0.2), elemento.Icone!,
            elemento.FormatoTotal.Invoke(valor), CalculadoraKPI.Evolucao(valor, valorAnterior),
            elemento.FormatoTotal.Invoke(valorAnterior), elemento.Descricao, elemento.TipoElemento,
            elemento.CategoriaElemento.GetDescription(), false, GetDescricaoClick(elemento, valor))
    {
    }

    /// <summary>What a click on the indicator opens, e.g. "Clique para ver os pedidos".</summary>
    public static string GetDescricaoClick(IElemento elemento, double valor) =>
        $"Clique para ver {(valor == 1 ? elemento.NomeSingular : elemento.NomePlural).ToLower()}";
}
