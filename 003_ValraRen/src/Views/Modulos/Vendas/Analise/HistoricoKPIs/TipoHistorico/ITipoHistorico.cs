/*
 * History-type contract keyed by an eTipoSelecao. It exposes capability flags, an optional column
 * eTipo and a ranking description, along with totals by day, totals by caller-defined period and
 * the largest sales.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Collections;
using System.Collections.Immutable;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.TipoHistorico
{
    public interface ITipoHistorico
    {
        eTipoSelecao TipoHistorico { get; }

        bool PermiteAnaliseDeMedia { get; }

        bool PermiteMaioresVendas { get; }
        bool PermiteMediaCliente { get; }
        bool PermiteHistorico { get; }

        eTipo? TipoColuna { get; }

        string GetDescricaoRanking(eTipo tipoDimensao);
        IEnumerable<DiaValor> GetTotalPorDia();
        IEnumerable<PeriodoValor> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo);
        /// <summary>
        /// Returns an already ordered sequence, so callers can chain ThenBy without sorting again.
        /// </summary>
        IOrderedEnumerable<EntidadeValor> GetMaioresVendas();
    }
}
