/*
 * Rates how many different products one client bought in the twelve months up to that client's
 * latest sale, against the same count for every other client. One local function counts the
 * client's distinct product IDs in that window. A second builds each other client's
 * distinct-product count from the shared database over the same window, derives bounds from those
 * counts and turns the client's count into a Nota. That Nota then picks the description and
 * observation texts and fills an AvaliacaoItem for display.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Model;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;
using System.Windows.Media;
using System.Windows;

namespace ValraRen.Services.AvaliacaoInteligente.Factories;

public static class MixProdutosFactory
{
    public static AvaliacaoItem GetAvaliacaoCliente(
        List<Venda> vendasCliente,
        List<VendaProduto> vendasProdutosCliente,
        Database virtualDatabase,
        int clienteID)
    {
        // The window ends at the client's latest emission date; Max throws on an empty list, so
        // vendasCliente needs at least one sale.
        var ultimaEmissao = vendasCliente.Max(x=> x.Emissao);
        // A sale dated exactly one year before the latest one falls outside the window, because
        // the lower bound is compared with > rather than >=.
        var dataInicio = ultimaEmissao.AddYears(-1);

        decimal CalcularValorInterno(DateOnly dataInicio, DateOnly dataFim)
        {
            // Joins sales to their items, keeps those in (dataInicio, dataFim] and counts distinct
            // ProdutoID values, so a product bought in many sales counts once.
            return (decimal)(
                (from venda in vendasCliente
                join vendaProduto in vendasProdutosCliente on venda.ID equals vendaProduto.VendaID
                where venda.Emissao > dataInicio && venda.Emissao <= dataFim
                select new {venda = venda, vendaProduto = vendaProduto }).Where(a => a.venda.Emissao > dataInicio && a.venda.Emissao <= dataFim).Select(a => a.vendaProduto.ProdutoID).Distinct()).Count();
        }

        var mixCliente = CalcularValorInterno(
            dataInicio, ultimaEmissao);

        // Grouping the other clients' items by ClienteID and counting distinct products per group
        // gives one mix value per client; clients without a sale in the window give no value.
        Nota ObterNotaInterno(decimal mixCliente, DateOnly dataInicial, DateOnly dataFinal)
        {
            //obtem mix de todos os outros clientes no mesmo intervalo
            var mixesClientes = (
                from venda in virtualDatabase.TodasVendas
                join vendaProduto in virtualDatabase.TodasVendasProduto on venda.ID equals
                    vendaProduto.VendaID
                where venda.ClienteID != clienteID && venda.Emissao > dataInicial &&
                      venda.Emissao <= dataFinal
                select new
                {
                    venda,
                    vendaProduto
                }).GroupBy(a => a.venda.ClienteID, a => a.vendaProduto.ProdutoID).Select(g => 
                    g.Distinct().Count());

            // Calcular a mediana dos mixes de todos os clientes
            var range = mixesClientes.OrderBy(x => x).Mediana(var: 0.2).ToArray();

            // The first and last values of the array returned by Mediana act as the lower and
            // upper bounds of the scale.
            var mixMenor = range.First();
            var mixMaior = range.Last();

            // When even the upper bound is below 4 products the result is ZeroEstrelas, which
            // later switches the item to its no-result message.
            if (mixMaior < 4) return Nota.ZeroEstrelas;

            // A narrow band is widened by 2 on each side: bounds 3 and 5 become 1 and 7, so a
            // client mix of 1 gets one star and 7 or more gets five.
            if (mixMaior - mixMenor < 4)
            {
                mixMenor -= 2;
                mixMaior += 2;
            }

            // Keeps the lower bound at 1 or more: bounds 2 and 4 widen to 0 and 6, then become 1
            // and 6.
            if (mixMenor < 1) mixMenor = 1;

            if (mixCliente <= mixMenor) return Nota.UmaEstrela;
            if (mixCliente >= mixMaior) return Nota.CincoEstrelas;

            // Interpolates against the adjusted bounds. The result is offset by 1 so a value of 0
            // maps to one star.
            return (Nota)(MathHelpers.GetParcela(
                             Convert.ToDouble(mixCliente),
                             Convert.ToDouble(mixMenor),
                             Convert.ToDouble(mixMaior),
                             5)
                         + 1);
        }

        var notaMixProdutos = ObterNotaInterno(mixCliente, dataInicio, ultimaEmissao);
        string[] notasDescr = { "Não calculado", "Muito baixo", "Pode melhorar", "Bom", "Ótimo", "Excelente" };
        string[] notasObs =
        {
            "",
            "O cliente comprou uma variedade baixa de produtos. Tente oferecer outros produtos.",
            "",
            "",
            "",
            ""
        };

        // Both arrays are indexed by the integer value of the Nota, and the first entry, "Não
        // calculado", belongs to the zero-star case.
        var notaDescr = notasDescr[(int)notaMixProdutos];
        var notaObs = notasObs[(int)notaMixProdutos];

        // For a zero-star rating the subtitle and value stay empty and SemResultado is set;
        // otherwise the value reads like "12 produtos", singular when the count is 1.
        AvaliacaoItem avaliacao = new()
        {
            Titulo = "Mix de produtos",
            Subtitulo = notaMixProdutos == Nota.ZeroEstrelas ? "" : $"Nos últimos 12 meses",
            Valor = (notaMixProdutos != Nota.ZeroEstrelas ? $"{mixCliente:N0} produto{(mixCliente == 1 ? "" : "s")}" : ""),
            Nota = notaMixProdutos,
            NotaDescricao = notaDescr,
            Observacao = notaObs,
            Legenda = "",
            Icone = (ImageSource)Application.Current.TryFindResource("IconeClienteMixProduto"),
            SemResultado = notaMixProdutos == Nota.ZeroEstrelas,
            MensagemSemResultado = notaMixProdutos == Nota.ZeroEstrelas ? "Não foi possível calcular esse índice, sua empresa vendeu um mix baixo no período." : ""
        };

        return avaliacao;
    }
}
