using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Services;

/// <summary>
///     Serviços referentes a relatórios.
/// </summary>
public static class RelatorioServices
{
    /// <summary>
    /// Calculates the total value based on the given collection of sales products and type selection.
    /// </summary>
    /// <param name="vendaProduto">The collection of sales products.</param>
    /// <param name="tipoValor">The type selection.</param>
    /// <returns>The total value based on the given type selection.</returns>
    public static object GetValorTotalFromVendaProduto(IEnumerable<VendaProduto> vendaProduto, eTipoSelecao tipoValor)
    {
        // The boxed result takes the numeric type of the summed field, so callers must not assume
        // one type. An empty sequence sums to zero. An unknown selection throws ArgumentException.
        return tipoValor switch
        {
            eTipoSelecao.Valor => vendaProduto.Sum(x => x.Valor),
            eTipoSelecao.Rentabilidade => vendaProduto.Sum(x => x.Rentabilidade),
            eTipoSelecao.ValorAdicional1 => vendaProduto.Sum(x => x.Valor1),
            eTipoSelecao.ValorAdicional2 => vendaProduto.Sum(x => x.Valor2),
            eTipoSelecao.ValorAdicional3 => vendaProduto.Sum(x => x.Valor3),
            eTipoSelecao.ValorAdicional4 => vendaProduto.Sum(x => x.Valor4),
            eTipoSelecao.ValorAdicional5 => vendaProduto.Sum(x => x.Valor5),
            eTipoSelecao.Quantidade => vendaProduto.Sum(x => x.Quantidade),
            eTipoSelecao.Quilos => vendaProduto.Sum(x => x.Quilos),
            eTipoSelecao.Litros => vendaProduto.Sum(x => x.Litros),
            eTipoSelecao.Metros => vendaProduto.Sum(x => x.Metros),
            eTipoSelecao.Margem => CalculadoraKPI.Margem(vendaProduto.Sum(x => x.Valor), vendaProduto.Sum(x => x.Rentabilidade)),
            _ => throw new ArgumentException("Tipo de valor não encontrado", nameof(tipoValor))
        };
    }
}
