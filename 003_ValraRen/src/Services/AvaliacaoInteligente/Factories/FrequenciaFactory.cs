/*
 * Grades how often a customer buys by setting their purchase frequency in days, as CalculadoraKPI
 * computes it, against a band drawn from the frequencies of all customers. The grade and a "Compra
 * a cada N dias" text are packed into an AvaliacaoItem. Local functions compute the customer's
 * frequency and the band from all sales, and GetNota turns the position within the band into
 * stars, with fewer days giving a higher grade.
 */
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;

namespace ValraRen.Services.AvaliacaoInteligente.Factories;

public static partial class FrequenciaFactory
{
    public static AvaliacaoItem GetAvaliacaoCliente(List<Venda> vendasCliente, Database virtualDatabase)
    {
        var (nota, mensagemFalha) = GetFrequenciaCliente();

        var notaDescricao = new string[] { "Não calculada", "Muito baixa", "Baixa", "Regular", "Alta", "Excelente" }[(int)nota];

        var observacao = new string[]
        {
            "",
            "Diminua o tempo entre as vendas para manter esse cliente ativo.",
            "O cliente compra abaixo do ritmo da carteira.",
            "",
            "",
            ""
        }[(int)nota];

        // mensagemFalha holds the failure text on ZeroEstrelas and the frequency text otherwise,
        // so Valor shows it only on success.
        return new()
        {
            Titulo = "Frequência",
            Valor = nota == Nota.ZeroEstrelas ? "" : mensagemFalha,
            Nota = nota,
            NotaDescricao = notaDescricao,
            Observacao = observacao,
            Legenda = "",
            Icone = (ImageSource)Application.Current.TryFindResource("IconeAvaliacaoFrequencia"),
            SemResultado = nota == Nota.ZeroEstrelas,
            MensagemSemResultado = mensagemFalha
        };

        (Nota nota, string mensagemFalha) GetFrequenciaCliente()
        {
            // Counts distinct emission dates, so several orders on one day count once. Fewer than
            // three dates fail.
            var quantidadeDiasVendas = vendasCliente.DistinctBy(x => x.Emissao).Count();

            if (quantidadeDiasVendas < 3)
                return (Nota.ZeroEstrelas, "Este cliente possui poucos pedidos, não é possível calcular a frequência de compra.");

            var frequencia = GetFrequencia(quantidadeDiasVendas);
            var (frequenciaMinimaClientes, frequenciaMaximaClientes) = GetFrequenciaMinimaMaxima();

            return GetIndices(frequencia, frequenciaMinimaClientes, frequenciaMaximaClientes);
        }
        double GetFrequencia(int quantidadeDiasVendas)
        {
            // The first and last purchase dates bound the span passed to FrequenciaCompraEmDias
            // together with the count of purchase days.
            var primeiraVenda = vendasCliente.Min(x => x.Emissao);
            var ultimaVenda = vendasCliente.Max(x => x.Emissao);

            return CalculadoraKPI.FrequenciaCompraEmDias(quantidadeDiasVendas, primeiraVenda, ultimaVenda);
        }
        (double, double) GetFrequenciaMinimaMaxima()
        {
            // Takes the frequencies of every customer, sorts them and cuts them with Mediana(0.2).
            // The first and last remaining values become the ends of the band.
            var indicesLimite = CalculadoraKPI.FrequenciaCompraClientesEmDias(virtualDatabase.TodasVendas)
                .OrderBy(x => x.frequencia)
                .Mediana(0.2)
                .ToArray();

            var frequenciaMinimaClientes = indicesLimite.First().frequencia;
            var frequenciaMaximaClientes = indicesLimite.Last().frequencia;

            // A band narrower than 10 days is widened by 5 on each side, so 12 to 18 becomes 7 to
            // 23.
            if (frequenciaMaximaClientes - frequenciaMinimaClientes < 10)
            {
                frequenciaMinimaClientes -= 5;
                frequenciaMaximaClientes += 5;
            }

            return (frequenciaMinimaClientes, frequenciaMaximaClientes);
        }
    }

    /// <summary>
    /// The grade of the customer's frequency against the band of the portfolio, and the text that
    /// shows it.
    /// </summary>
    private static (Nota nota, string mensagem) GetIndices(double frequenciaCliente, double frequenciaMinimaClientes, double frequenciaMaximaClientes) =>
        (GetNota(frequenciaCliente, frequenciaMinimaClientes, frequenciaMaximaClientes),
         $"Compra a cada {frequenciaCliente:N0} dia{(Math.Round(frequenciaCliente) == 1 ? "" : "s")}");

    /// <summary>
    /// Lower values mean more frequent buying: a frequency below the band gives five stars, and one
    /// above it gives one.
    /// </summary>
    private static Nota GetNota(double frequenciaCliente, double frequenciaMinimaClientes, double frequenciaMaximaClientes)
    {
        if (frequenciaCliente < frequenciaMinimaClientes)
            return Nota.CincoEstrelas;

        if (frequenciaCliente > frequenciaMaximaClientes)
            return Nota.UmaEstrela;

        // Inside the band, the MathHelpers.GetParcela result is subtracted from 5 and cast to
        // Nota, so that result must keep the cast within the enum's values.
        return (Nota)(5 - MathHelpers.GetParcela(frequenciaCliente, frequenciaMinimaClientes, frequenciaMaximaClientes, 5));
    }
}
