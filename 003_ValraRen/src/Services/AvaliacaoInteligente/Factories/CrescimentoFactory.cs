/*
 * Grades a customer's revenue growth by comparing the summed item values of the latest inactivity
 * window with the window before it, and packs the grade into an AvaliacaoItem. CalcularIndice
 * rejects customers with fewer than two sales, too short a history or an empty window, and returns
 * ZeroEstrelas with a message in those cases. Otherwise it sends the recent-to-previous ratio
 * through GetNota, and GetToolTipAvaliacao turns both sums into tooltip text.
 */
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;

namespace ValraRen.Services.AvaliacaoInteligente.Factories;

public static class CrescimentoFactory
{
    public static AvaliacaoItem GetAvaliacaoCliente
    (
        List<Venda> vendasCliente,
        List<VendaProduto> vendasProdutosCliente,
        Database virtualDatabase
    )
    {
        // This value appears only in the texts shown to the user. The window length comes from
        // ConfiguracoesAtividade in GetComQuantosDiasClienteSeTornaInativo.
        var mesesInatividade = Preferencias.GetPreferencias().Atividade_MesesInativo;

        var comQuantosDiasClienteSeTornaInativo = GetComQuantosDiasClienteSeTornaInativo();

        (Nota, string, decimal, decimal) CalcularIndice
        (
            int diasParaSeTornarInativo
        )
        {
            var emissoes = vendasCliente.Select(x => x.Emissao).Distinct();

            // This counts sales rows rather than distinct dates, so two orders on the same day
            // pass the check.
            if (vendasCliente.Count < 2)
                return GetRetornoFalha("Este cliente realizou poucos pedidos, não foi possível avaliar o crescimento.");

            // The first purchase must lie at least two windows before the end of the allowed
            // period, so that both compared windows fall inside the customer's history.
            if (emissoes.Min().DiasAte(virtualDatabase.PeriodoPermitido.Final) < comQuantosDiasClienteSeTornaInativo * 2)
                return GetRetornoFalha($"Este cliente compra há menos de {mesesInatividade * 2} meses, ainda não é possível avaliar seu crescimento.");

            var faturamentosMensais = GetFaturamentosMensais();

            // The recent window has no upper bound, so it takes every date from Final minus the
            // window length onward. The previous window is the half-open span one window earlier.
            var faturamentoInicial = faturamentosMensais.Where(x => x.dataEmissao >= virtualDatabase.PeriodoPermitido.Final.AddDays(-diasParaSeTornarInativo)).Sum(x => x.faturamento);
            var faturamentoAnterior = faturamentosMensais.Where(x => x.dataEmissao >= virtualDatabase.PeriodoPermitido.Final.AddDays(-diasParaSeTornarInativo * 2) && x.dataEmissao < virtualDatabase.PeriodoPermitido.Final.AddDays(-diasParaSeTornarInativo)).Sum(x => x.faturamento);

            if (faturamentoInicial == 0)
                return GetRetornoFalha($"Este cliente não comprou nos últimos {mesesInatividade} meses, e não é possível avaliar seu crescimento.");

            if (faturamentoAnterior == 0)
                return GetRetornoFalha($"O cliente ficou um período sem comprar, não é possível avaliar seu crescimento recente.");

            // Both sums are non-zero by this point. For example, 1,500 recent against 1,000 before
            // gives 1.5, which GetNota grades QuatroEstrelas.
            var indice = faturamentoInicial / faturamentoAnterior;

            var nota = GetNota(indice);

            return (nota, "", faturamentoInicial, faturamentoAnterior);
        }

        // Groups by each emission date rather than by month and sums the Valor of that date's
        // items. The inner join drops sales that have no items.
        IEnumerable<(DateOnly dataEmissao, decimal faturamento)> GetFaturamentosMensais()
        {
            return from venda in vendasCliente
                   join vendaProduto in vendasProdutosCliente
                    on venda.ID equals vendaProduto.VendaID
                   group vendaProduto by venda.Emissao into g
                   orderby g.Key
                   select (dataEmissao: g.Key, faturamento: g.Sum(x => x.Valor));
        }
        int GetComQuantosDiasClienteSeTornaInativo()
        {
            // Measures, with DiasAte, the span from the period's end moved back by the configured
            // number of months up to the end itself.
            return virtualDatabase.PeriodoPermitido.Final.AddMonths(ConfiguracoesAtividade.GetFromPreferences().MesesParaSeTornarInativo * -1)
                .DiasAte(virtualDatabase.PeriodoPermitido.Final);
        }
        (Nota, string, decimal, decimal) GetRetornoFalha(string mensagem) => (Nota.ZeroEstrelas, mensagem, 0, 0);

        var (nota, mensagemFalha, valor, valorAnterior) = CalcularIndice(comQuantosDiasClienteSeTornaInativo);

        // Both arrays are indexed by (int)nota, so the enum's values must stay within 0 to 5. Only
        // entries 1 and 2 of the observations carry text.
        var notaDescricao = new string[] { "Não calculado", "Em queda rápida", "Em queda", "Estável", "Em crescimento", "Em crescimento rápido" }[(int)nota];

        var observacao = new string[]
        {
            "",
            "O cliente está deixando de comprar. Tente aumentar o valor ou frequência das vendas.",
            "O valor mensal do cliente está diminuindo.",
            "",
            "",
            ""
        }[(int)nota];

        var valorStr = nota == Nota.ZeroEstrelas ? "" : notaDescricao;
        var subTitulo = nota == Nota.ZeroEstrelas ? "" : $"Nos últimos {mesesInatividade} meses";

        return new()
        {
            Titulo = "Crescimento",
            Subtitulo = subTitulo,
            Valor = valorStr,
            Nota = nota,
            NotaDescricao = notaDescricao,
            Observacao = observacao,
            Legenda = "",
            Icone = (ImageSource)Application.Current.TryFindResource("IconeClienteCrescimento"),
            SemResultado = nota == Nota.ZeroEstrelas,
            MensagemSemResultado = nota == Nota.ZeroEstrelas ? mensagemFalha : "",
            ToolTip = GetToolTipAvaliacao(nota, valor, valorAnterior, mesesInatividade)
        };
    }

    internal static string? GetToolTipAvaliacao(Nota nota, decimal? valor, decimal? valorAnterior, int mesesInatividade)
    {
        if (!valor.HasValue) return null;
        if (nota == Nota.ZeroEstrelas) return null;

        var parte1 = $"O cliente comprou {valor.Value:C} nos últimos {mesesInatividade} meses.\nNos meses anteriores, havia comprado {valorAnterior.GetValueOrDefault():C}.";

        // The percentage line appears only when both amounts are non-zero. The drop branch negates
        // Evolucao's result before formatting it.
        var parte2 = (valor.HasValue && valorAnterior.HasValue && valor.Value != 0 && valorAnterior.Value != 0) switch
        {
            true => valor.Value >= valorAnterior.Value ? $"Registrou um crescimento de {CalculadoraKPI.Evolucao(valor.Value, valorAnterior.Value):P0} no período." : $"Registrou uma queda de {-CalculadoraKPI.Evolucao(valor.Value, valorAnterior.Value):P0} no período.",
            _ => null
        };

        if (parte2 == null)
            return parte1;

        return parte1 + $"{"\n"}{"\n"}" + parte2;
    }

    internal static Nota GetNota(decimal taxa)
    {
        // Thresholds on the recent/previous ratio are 2 or more for five stars, 1.1 for four, 0.75
        // for three, 0.5 for two, and anything lower gives one. For example, 0.6 gives
        // DuasEstrelas, and this method never returns ZeroEstrelas.
        return taxa switch
        {
            var t when t >= 2 => Nota.CincoEstrelas,
            var t when t >= 1.1m => Nota.QuatroEstrelas,
            var t when t >= 0.75m => Nota.TresEstrelas,
            var t when t >= 0.5m => Nota.DuasEstrelas,
            _ => Nota.UmaEstrela,
        };
    }
}
