/*
 * Holds one entry that pairs an eTipoSelecao value with a title, a count and a link instruction
 * string; the constructor sets all four, and they stay settable afterwards.
 */
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;

public class QuantidadeTipo
{
    public QuantidadeTipo(eTipoSelecao tipoDashboard, string titulo, int quantidade, string instrucaoLink)
    {
        TipoDashboard = tipoDashboard;
        Titulo = titulo;
        Quantidade = quantidade;
        InstrucaoLink = instrucaoLink;
    }

    public eTipoSelecao TipoDashboard { get; set; }

    public string Titulo { get; set; }

    public int Quantidade { get; set; }

    public string InstrucaoLink { get; set; }
}
