/*
 * Grades how recently a client last bought on a 1-to-5 Nota scale and wraps the result in an
 * AvaliacaoItem. The item carries a description, advice text, elapsed-time wording and an icon.
 * The inactivity window comes from the configured MesesParaSeTornarInativo, counted back from the
 * end of the allowed period, and is split into five equal steps. Overloads accept a Database, a
 * list of sales, or a last-sale date already known. GetAvaliacaoClientes computes the window once
 * and reuses it for every client.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;

namespace ValraRen.Services.AvaliacaoInteligente.Factories;

public static class UltimaCompraFactory
{
    /// <summary>
    /// Indexed by the grade minus 1, so the first entry is grade 1 (oldest purchase) and the last
    /// is grade 5. Only the two lowest grades carry advice text in NotasObservacoes.
    /// </summary>
    private static readonly string[] NotasDescricoes = { "Muito antiga", "Antiga", "Há algum tempo", "Recente", "Muito recente" };
    private static readonly string[] NotasObservacoes = { "Realize uma nova venda para reativar o cliente.", "Realize uma nova venda para não perder esse cliente.", "", "", "" };
    
    public static AvaliacaoItem GetAvaliacaoCliente(List<Venda> vendasCliente, Database virtualDatabase)
    {
        int diasSemCompraParaInativar = GetDiasSemCompraParaSeTornarInativo(virtualDatabase);

        return GetAvaliacaoCliente(vendasCliente, virtualDatabase.PeriodoPermitido.Final, diasSemCompraParaInativar);
    }
    
    public static int GetDiasSemCompraParaSeTornarInativo(Database virtualDatabase)
    {
        return GetDiasSemCompraParaSeTornarInativo(virtualDatabase.PeriodoPermitido.Final);
    }

    /// <summary>
    /// Turns the month setting into days by stepping back that many calendar months from the period
    /// end and taking DiasAte from there to the period end. The result depends on which months are
    /// covered.
    /// </summary>
    public static int GetDiasSemCompraParaSeTornarInativo(DateOnly periodoFinalPermitido)
    {
        return periodoFinalPermitido
            .AddMonths(Model.ConfiguracoesAtividade.GetFromPreferences().MesesParaSeTornarInativo * -1)
            .DiasAte(periodoFinalPermitido);
    }

    /// <summary>
    /// The window is computed once for the whole batch. A client listed twice makes ToDictionary
    /// throw ArgumentException.
    /// </summary>
    public static Dictionary<Cliente, AvaliacaoItem> GetAvaliacaoClientes(List<(Cliente, DateOnly)> clientesUltimaVenda, DateOnly periodoFinalPermitido)
    {
        int diasParaSeTornarInativo = GetDiasSemCompraParaSeTornarInativo(periodoFinalPermitido);

        return clientesUltimaVenda
            .Select(x => new { Cliente = x.Item1, Avaliacao = GetAvaliacaoCliente(x.Item2, periodoFinalPermitido, diasParaSeTornarInativo) })
            .ToDictionary(x => x.Cliente, x => x.Avaliacao);
    }

    /// <summary>
    /// Only the latest Emissao matters. An empty list makes Max throw InvalidOperationException.
    /// </summary>
    public static AvaliacaoItem GetAvaliacaoCliente(List<Venda> vendasCliente, DateOnly periodoFinalPermitido, double diasSemCompraParaInativar)
    {
        var dataUltimaVendaCliente = vendasCliente.Max(x => x.Emissao);

        return GetAvaliacaoCliente(dataUltimaVendaCliente, periodoFinalPermitido, diasSemCompraParaInativar);
    }

    public static AvaliacaoItem GetAvaliacaoCliente(DateOnly dataUltimaVendaCliente, DateOnly periodoFinalPermitido, double diasSemCompraParaInativar)
    {
        var (nota, valor) = CalculaNotaEValor();
        var notaDescricao = NotasDescricoes[(int)nota - 1];
        var observacao = NotasObservacoes[(int)nota - 1];

        // TryFindResource returns null when the resource is missing, so Icone may be null.
        return new AvaliacaoItem
        {
            Titulo = "Última compra",
            Valor = valor,
            Nota = nota,
            NotaDescricao = notaDescricao,
            Observacao = observacao,
            Legenda = "",
            Icone = (ImageSource)Application.Current.TryFindResource("IconeAvaliacaoUltimaCompra")
        };

        (Model.Nota nota, string valor) CalculaNotaEValor()
        {
            // Whole days between the last sale and the period end, the same reference date used
            // for the window.
            int diasDesdeUltimaVendaCliente = dataUltimaVendaCliente.DiasAte(periodoFinalPermitido);
            // Each step is a fifth of the window. A 90-day window gives steps of 18 days.
            double passoCasaDecimal = diasSemCompraParaInativar / 5;

            // With 18-day steps, 10 days gives ceil(4.44) = 5, 20 days gives ceil(3.89) = 4, and
            // 45 days gives ceil(2.5) = 3. At 72 days or more the result is 1 or less, and
            // Math.Max keeps it at 1. The displayed value is the lowercased elapsed-time text for
            // the last sale date.
            return ((Model.Nota)(int)Math.Max(1, Math.Ceiling(5 - (diasDesdeUltimaVendaCliente / passoCasaDecimal))), 
                DateTimeHelpers.GetEllapsedTimeDescription(dataUltimaVendaCliente.ToDateTime(TimeOnly.MinValue)).ToLower());
        }
    }
}
