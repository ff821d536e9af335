/*
 * Carries the selection type, the value type and, optionally, the filters of a chosen funnel item.
 */
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Analise.Funil;

public class ItemSelecionadoEventArgs
{
    public eTipoSelecao Selecao { get; init; }
    public eTipoSelecao Valor { get; init; }
    public List<Filtro> Filtros { get; init; }
    public ItemSelecionadoEventArgs(eTipoSelecao selecao, eTipoSelecao valor, List<Filtro> filtros)
    {
        Selecao = selecao;
        Valor = valor;
        Filtros = filtros;
    }
    /// <summary>
    /// This overload never assigns Filtros, so it stays null and readers must check it before use.
    /// </summary>
    public ItemSelecionadoEventArgs(eTipoSelecao selecao, eTipoSelecao valor)
    {
        Selecao = selecao;
        Valor = valor;
    }
}
