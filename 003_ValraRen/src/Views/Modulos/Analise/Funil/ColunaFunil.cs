/*
 * Describes one funnel column: its initial selection and value types, whether it is the first
 * column, the type selected in the column before it, and its filter list.
 */
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Analise.Funil;

public class ColunaFunil
{
    public string Key { get; init; }
    public List<Filtro> Filtros { get; init; }
    public eTipoSelecao SelecaoInicial { get; init; }
    public eTipoSelecao ValorInicial { get; init; }
    public bool EhPrimeiraColuna { get; init; }
    /// <summary>
    /// The only property that can still change after construction.
    /// </summary>
    public eTipoSelecao? SelecaoAnterior { get; set; }
    /// <summary>The first column of the funnel: nothing was selected before it.</summary>
    public ColunaFunil(eTipoSelecao selecaoInicial, eTipoSelecao valorInicial) : this(selecaoInicial, valorInicial, true, null) { }
    public ColunaFunil(eTipoSelecao selecaoInicial, eTipoSelecao valorInicial, bool ehPrimeiraColuna, eTipoSelecao? selecaoAnterior)
    {
        // A new GUID is made for each instance, so two columns built from equal arguments still
        // get distinct keys.
        Key = Guid.NewGuid().ToString();
        Filtros = new();
        SelecaoInicial = selecaoInicial;
        ValorInicial = valorInicial;
        EhPrimeiraColuna = ehPrimeiraColuna;
        SelecaoAnterior = selecaoAnterior;
    }
    public ColunaFunil(eTipoSelecao selecaoInicial, eTipoSelecao valorInicial, bool ehPrimeiraColuna, eTipoSelecao? selecaoAnterior, List<Filtro> filtros)
    {
        Key = Guid.NewGuid().ToString();
        // Keeps the caller's list itself rather than a copy, so later changes made through either
        // reference show up in both.
        Filtros = filtros;
        SelecaoInicial = selecaoInicial;
        ValorInicial = valorInicial;
        EhPrimeiraColuna = ehPrimeiraColuna;
        SelecaoAnterior = selecaoAnterior;
    }
}
