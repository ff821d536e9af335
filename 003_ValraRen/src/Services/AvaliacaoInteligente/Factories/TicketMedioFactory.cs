/*
 * Rates a client's average order value over the twelve months up to a given date against the same
 * figure for all other clients. The short overload uses the client's latest emission date as that
 * date and forwards to the full one. The full overload computes the client's value from its sale
 * items and builds one value per other client from the shared database over the same window. It
 * then scores the client between bounds taken from those values and fills an AvaliacaoItem with
 * the currency-formatted value and the texts chosen by the rating.
 */
using System.Windows;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;

namespace ValraRen.Services.AvaliacaoInteligente.Factories;

public static class TicketMedioFactory
{
    /// <summary>
    /// Indexed by the integer value of the Nota.
    /// </summary>
    private static readonly string[] NotasDescricoes = { "Não calculado", "Muito baixo", "Baixo", "Bom", "Ótimo", "Excelente" };

    /// <summary>
    /// Indexed by the Nota value minus one, so it has one entry fewer than NotasDescricoes and its
    /// first text goes with the value 1.
    /// </summary>
    private static readonly string[] NotasObservacoes =
    {
        "Os pedidos estão muito abaixo do esperado. Tente aumentar o valor dos próximos.",
        "Os pedidos desse cliente estão abaixo do esperado.",
        "",
        "",
        ""
    };

    public static AvaliacaoItem GetAvaliacaoCliente(
        List<Venda> vendasCliente, 
        List<VendaProduto> vendasProdutosCliente,
        Database virtualDatabase,
        int clienteID)
    {
        // Max throws on an empty list, so this overload needs at least one sale.
        var ultimaVenda = vendasCliente.Max(x => x.Emissao);
        return GetAvaliacaoCliente(vendasCliente, vendasProdutosCliente, virtualDatabase, clienteID, ultimaVenda);
    }

    public static AvaliacaoItem GetAvaliacaoCliente(
        List<Venda> vendasCliente, 
        List<VendaProduto> vendasProdutosCliente,
        Database virtualDatabase,
        int clienteID,
        DateOnly dataUltimaVenda)
    {
        // The window is (one year before dataUltimaVenda, dataUltimaVenda], so a sale exactly one
        // year earlier is excluded.
        var dataInicio = dataUltimaVenda.AddYears(-1);

        decimal CalcularValorInterno(DateOnly dataInicio, DateOnly dataFim)
        {
            // Flattens the client's items in the window into pairs of sale ID and item value.
            var vendas = (
                from venda in vendasCliente
                join vendaProduto in vendasProdutosCliente on venda.ID equals vendaProduto.VendaID
                where venda.Emissao > dataInicio && venda.Emissao <= dataFim
                select new { venda = venda, vendaProduto = vendaProduto }).Where(a => a.venda.Emissao > dataInicio && a.venda.Emissao <= dataFim).Select(a => new
                {
                    vendaID = a.vendaProduto.VendaID,
                    valor = a.vendaProduto.Valor
                }).ToArray();
        
            
            // Counts distinct sale IDs, not products: a sale with three items counts once, while
            // all three item values enter the sum.
            var mix = vendas.DistinctBy(x => x.vendaID).Count();
        
            // The result comes from CalculadoraKPI.TicketMedio, given the summed item values and
            // that sale count.
            return CalculadoraKPI.TicketMedio(vendas.Sum(x => x.valor), mix);
        }

        var ticketMedioCliente = CalcularValorInterno(
            dataInicio, dataUltimaVenda);

        // Each other client with sales in the window yields one value, computed the same way as
        // the client's own: its summed item values and its count of distinct sales passed to
        // CalculadoraKPI.TicketMedio.
        Nota ObterNotaInterno(decimal ticketMedioCliente, DateOnly dataInicial, DateOnly dataFinal)
        {

            // Obtem todos os ticket medio de todos os outros clientes no mesmo intervalo
            var ticketsMedioClientes = 
                from venda in virtualDatabase.TodasVendas
                join vendaProduto in virtualDatabase.TodasVendasProduto on venda.ID equals vendaProduto.VendaID
                where venda.ClienteID != clienteID && venda.Emissao > dataInicial &&
                      venda.Emissao <= dataFinal
                select new
                {
                    venda,
                    vendaProduto
                } into selecao
                select new
                {
                    clienteID = selecao.venda.ClienteID,
                    selecao.vendaProduto.Valor,
                    selecao.vendaProduto.VendaID
                } into selecao
                group selecao by selecao.clienteID into g
                select CalculadoraKPI.TicketMedio(g.Sum(x => x.Valor), g.DistinctBy(x => x.VendaID).Count());

            // Calcular a mediana dos ticketsmedios de todos os clientes
            var range = ticketsMedioClientes.OrderBy(x=>x).Mediana(var: 0.2).ToArray();

            // The first and last values of the Mediana result bound the scale; a value at or below
            // the lower bound gets one star, and one at or above the upper bound gets five.
            var ticketMedioMenor = range.First();
            var ticketMedioMaior = range.Last();

            if (ticketMedioCliente <= ticketMedioMenor) return Nota.UmaEstrela;
            if (ticketMedioCliente >= ticketMedioMaior) return Nota.CincoEstrelas;
        
            // Between the bounds, GetParcela is called with five parts over the same bounds, and 1
            // is added before casting to Nota.
            return (Nota)(MathHelpers.GetParcela(
                               Convert.ToDouble(ticketMedioCliente),
                               Convert.ToDouble(range.First()),
                               Convert.ToDouble(range.Last()),
                               5)
                           + 1);
        }

        var notaTicketMedio = ObterNotaInterno(ticketMedioCliente, dataInicio, dataUltimaVenda);
        
        var notaDescr = NotasDescricoes[(int)notaTicketMedio];
        var notaObs = NotasObservacoes[(int)notaTicketMedio-1];

        // ToString("C") formats the value with the current culture's currency format, and unlike
        // the mix rating no no-result state is set here.
        AvaliacaoItem avaliacao = new()
        {
            Titulo = "Ticket médio",
            Valor = ticketMedioCliente.ToString("C"),
            Subtitulo = $"Nos últimos 12 meses",
            Nota = notaTicketMedio,
            NotaDescricao = notaDescr,
            Observacao = notaObs,
            Legenda = "",
            Icone = (ImageSource)Application.Current.TryFindResource("IconeAvaliacaoTicketMedio"),
        };

        return avaliacao;
    }
}
