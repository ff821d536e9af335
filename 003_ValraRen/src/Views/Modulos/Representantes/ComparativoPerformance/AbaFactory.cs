/*
 * Maps a ranking type chosen for the representative performance comparison to the page view that
 * displays it. GetPaginaView is the only public entry point: most ranking types go to a
 * ranking-module page grouped by representative, while ClientesAbertos goes to an
 * acquisition-module page of total openings per representative.
 */
using System.Collections.Generic;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.AberturasEPerdas.TotalAberturas;
using ValraRen.Views.Pagina;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using Cyreren.Services.Model;
using Cyreren.Helpers.Datas;
using System.Linq;
using System;

namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance
{
    public static class AbaFactory
    {
        /// <summary>
        /// Picks the builder from the ranking type; for example, TicketMedio yields a ranking page
        /// grouped by representative that measures eTipoSelecao.TicketMedio.
        /// </summary>
        public static PaginaView GetPaginaView(eTipoRanking tipoRanking, Database database, List<Filtro> filtros, Periodo periodo)
        {
            switch (tipoRanking)
            {
                case eTipoRanking.ValorTotal:
                    return GetPaginaValor(eTipoSelecao.Valor, database, filtros, periodo);
                case eTipoRanking.ClientesAtendidos:
                    return GetPaginaValor(eTipoSelecao.Cliente, database, filtros, periodo);
                case eTipoRanking.ClientesAbertos:
                    return GetPaginaAberturaPerdaRepresentante(database, filtros, periodo);
                case eTipoRanking.PedidosRealizados:
                    return GetPaginaValor(eTipoSelecao.Pedido, database, filtros, periodo);
                case eTipoRanking.TicketMedio:
                    return GetPaginaValor(eTipoSelecao.TicketMedio, database, filtros, periodo);
                case eTipoRanking.RentabilidadeTotal:
                    return GetPaginaValor(eTipoSelecao.Rentabilidade, database, filtros, periodo);
                case eTipoRanking.Margem:
                    return GetPaginaValor(eTipoSelecao.Margem, database, filtros, periodo);
                case eTipoRanking.MixDeProdutos:
                    return GetPaginaValor(eTipoSelecao.Produto, database, filtros, periodo);
                case eTipoRanking.CidadesAtendidas:
                    return GetPaginaValor(eTipoSelecao.Cidade, database, filtros, periodo);
                // Any eTipoRanking value without a case here throws NotImplementedException, so a
                // new ranking type needs its own case.
                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Builds an acquisition-module page from the database's own filter set, copied into a new
        /// list by ToList, together with the given period.
        /// </summary>
        private static PaginaView GetPaginaAberturaPerdaRepresentante(
            Database database,
            List<Filtro> filtros, 
            Periodo periodo) =>
            new PaginaView
            (eModulo.Aquisicao,
                new ConfiguracoesTotalAberturas(eTipoSelecao.Representante),
                database.Filtros.ToList(),
                periodo);

        /// <summary>
        /// Every ranking page groups by representative, and tipoValor selects the measure shown;
        /// the given filters and period are passed through unchanged.
        /// </summary>
        private static PaginaView GetPaginaValor(
            eTipoSelecao tipoValor,
            Database database,
            List<Filtro> filtros, 
            Periodo periodo) =>
            new PaginaView
            (eModulo.Ranking,
                new ConfiguracoesModuloRanking
                    (eTipoSelecao.Representante,
                    tipoValor),
                    filtros,
                    periodo);
    }
}
