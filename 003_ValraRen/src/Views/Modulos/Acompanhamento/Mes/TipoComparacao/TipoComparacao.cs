/*
 * Turns a selected month into the period it is compared against, with one strategy class for each
 * comparison kind. The factory lists the four kinds for display and builds the matching strategy
 * from an enum value. Each strategy reads only the year and month of the start date. The partial
 * kinds also read the day number of the end date. Every strategy returns null when no month is
 * given.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes.TipoComparacao
{
    public class TipoComparacaoMesAnoAnteriorCompleto : ITipoComparacaoMes
    {
        public eTipoComparacaoMes TipoComparacao => eTipoComparacaoMes.AnoAnteriorCompleto;
        public string Nome => "Ano anterior completo";
        public string Descricao => "Mesmo mês no ano anterior, considerando todas as vendas do mês inteiro.";
        
        public Cyreren.Helpers.Datas.Periodo GetMesAnterior(Cyreren.Helpers.Datas.Periodo mes, Cyreren.Helpers.Datas.Periodo periodoPermitido)
        {
            if (mes == null) return null;
            
            // Day 1 exists in every month, so this construction cannot fail, and the day of
            // mes.Inicial is ignored.
            DateOnly primeiroDiaAnoAnterior = new DateOnly(mes.Inicial.Year - 1, mes.Inicial.Month, 1);
            // Adding a month and stepping back one day gives the month's last day, so 2023-02-01
            // becomes 2023-02-28.
            DateOnly ultimoDiaAnoAnterior = primeiroDiaAnoAnterior.AddMonths(1).AddDays(-1);
            
            return new Periodo(primeiroDiaAnoAnterior, ultimoDiaAnoAnterior);
        }
    }

    public class TipoComparacaoMesAnoAnteriorParcial : ITipoComparacaoMes
    {
        public eTipoComparacaoMes TipoComparacao => eTipoComparacaoMes.AnoAnteriorParcial;
        public string Nome => "Ano anterior";
        public string Descricao => "Mesmo mês no ano anterior, considerando apenas os dias já corridos desse mês.";
        
        public Cyreren.Helpers.Datas.Periodo GetMesAnterior(Cyreren.Helpers.Datas.Periodo mes, Cyreren.Helpers.Datas.Periodo periodoPermitido)
        {
            if (mes == null) return null;
            
            DateOnly primeiroDiaAnoAnterior = new DateOnly(mes.Inicial.Year - 1, mes.Inicial.Month, 1);
            DateOnly ultimoDiaAnoAnteriorMesCompleto = primeiroDiaAnoAnterior.AddMonths(1).AddDays(-1);
            // Keeps the elapsed day count of the selected month, capped at the length of the
            // previous year's month. A period ending 2024-02-29 maps to 2023-02-01 through
            // 2023-02-28, and one ending on the 15th maps to the 1st through the 15th.
            DateOnly ultimoDiaAnoAnteriorParcial = mes.Final.Day <= ultimoDiaAnoAnteriorMesCompleto.Day
                ? new DateOnly(primeiroDiaAnoAnterior.Year, primeiroDiaAnoAnterior.Month, mes.Final.Day)
                : ultimoDiaAnoAnteriorMesCompleto;
            
            return new Periodo(primeiroDiaAnoAnterior, ultimoDiaAnoAnteriorParcial);
        }
    }

    public class TipoComparacaoMesAnteriorCompleto : ITipoComparacaoMes
    {
        public eTipoComparacaoMes TipoComparacao => eTipoComparacaoMes.MesAnteriorCompleto;
        public string Nome => "Mês anterior completo";
        public string Descricao => "Todos os dias do mês anterior";
        
        /// <summary>
        /// Returns the whole previous month, however far the selected month has run.
        /// </summary>
        public Cyreren.Helpers.Datas.Periodo GetMesAnterior(Cyreren.Helpers.Datas.Periodo mes, Cyreren.Helpers.Datas.Periodo periodoPermitido)
        {
            if (mes == null) return null;
            
            // Stepping back from the first of the month avoids day overflow, so 2024-03-01 becomes
            // 2024-02-01.
            DateOnly primeiroDiaMesAnterior = new DateOnly(mes.Inicial.Year, mes.Inicial.Month, 1).AddMonths(-1);
            DateOnly ultimoDiaMesAnterior = primeiroDiaMesAnterior.UltimoDiaDoMes();
            
            return new Periodo(primeiroDiaMesAnterior, ultimoDiaMesAnterior);
        }
    }

    public class TipoComparacaoMesAnteriorParcial : ITipoComparacaoMes
    {
        public eTipoComparacaoMes TipoComparacao => eTipoComparacaoMes.MesAnteriorParcial;
        public string Nome => "Mês anterior";
        public string Descricao => "Mês anterior parcial, considerando apenas os dias já corridos desse mês.";
        
        public Cyreren.Helpers.Datas.Periodo GetMesAnterior(Cyreren.Helpers.Datas.Periodo mes, Cyreren.Helpers.Datas.Periodo periodoPermitido)
        {
            if (mes == null) return null;
            
            DateOnly primeiroDiaMesAnterior = new DateOnly(mes.Inicial.Year, mes.Inicial.Month, 1).AddMonths(-1);
            DateOnly ultimoDiaMesAnteriorMesCompleto = primeiroDiaMesAnterior.UltimoDiaDoMes();
            // Uses the same cap as the yearly partial case. A March period ending on the 31st
            // compares with 2024-02-01 through 2024-02-29, and one ending on the 10th compares
            // with February 1 through 10.
            DateOnly ultimoDiaMesAnteriorParcial = mes.Final.Day <= ultimoDiaMesAnteriorMesCompleto.Day
                ? new DateOnly(primeiroDiaMesAnterior.Year, primeiroDiaMesAnterior.Month, mes.Final.Day)
                : ultimoDiaMesAnteriorMesCompleto;
            
            return new Periodo(primeiroDiaMesAnterior, ultimoDiaMesAnteriorParcial);
        }
    }

    public static class TipoComparacaoMesFactory
    {
        public static IEnumerable<TipoComparacaoMesItem> GetTiposComparacao()
        {
            // The list order is the order in which the options are offered. Select is deferred, so
            // each enumeration of the result builds fresh items, with DataFormatada left empty.
            return new List<ITipoComparacaoMes>
                {
                    new TipoComparacaoMesAnteriorParcial(),
                    new TipoComparacaoMesAnteriorCompleto(),
                    new TipoComparacaoMesAnoAnteriorParcial(),
                    new TipoComparacaoMesAnoAnteriorCompleto()
                }.Select(x => new TipoComparacaoMesItem
                {
                    TipoComparacao = x.TipoComparacao,
                    Nome = x.Nome,
                    DataFormatada = "",
                    Descricao = x.Descricao
                });
        }
        
        public static ITipoComparacaoMes GetTipoComparacao(eTipoComparacaoMes tipoComparacao)
        {
            // Returns a new strategy on each call, and any value outside the four kinds throws
            // ArgumentOutOfRangeException.
            return tipoComparacao switch
            {
                eTipoComparacaoMes.MesAnteriorParcial => new TipoComparacaoMesAnteriorParcial(),
                eTipoComparacaoMes.MesAnteriorCompleto => new TipoComparacaoMesAnteriorCompleto(),
                eTipoComparacaoMes.AnoAnteriorParcial => new TipoComparacaoMesAnoAnteriorParcial(),
                eTipoComparacaoMes.AnoAnteriorCompleto => new TipoComparacaoMesAnoAnteriorCompleto(),
                _ => throw new ArgumentOutOfRangeException(nameof(tipoComparacao), tipoComparacao, null)
            };
        }
    }
}
