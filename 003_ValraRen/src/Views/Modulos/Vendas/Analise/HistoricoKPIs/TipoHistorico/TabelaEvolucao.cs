namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.TipoHistorico;

/// <summary>
/// Base of the rows of an evolution table (per period or per day).
/// </summary>
public abstract class TabelaEvolucao
{
}
