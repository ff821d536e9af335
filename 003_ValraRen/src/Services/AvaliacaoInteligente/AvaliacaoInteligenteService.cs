/*
 * Computes five ratings per customer (last purchase, average ticket, frequency, growth and product
 * mix) from the in-memory database by handing each customer's sales and sale items to one factory
 * per category. The bulk path first groups sales and sale items by customer. It then rates last
 * purchase for every customer in one batch and builds each customer's remaining ratings in
 * parallel. The single-customer path filters one customer's sales and runs the five factories
 * concurrently.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services.AvaliacaoInteligente.Factories;
using ValraRen.VirtualDatabase.DataModel;
using System.Collections.Concurrent;
using static global::Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao.AvaliacaoItem;

namespace ValraRen.Services.AvaliacaoInteligente;

public static class AvaliacaoInteligenteService
{
    /// <summary>
    /// Keys are Cliente instances rather than IDs. Each customer with at least one sale gets one
    /// entry holding all five rating categories.
    /// </summary>
    public static async Task<Dictionary<Cliente, Dictionary<eTipoAvaliacaoInteligente, global::Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao.AvaliacaoItem>>> GetAvaliacaoClientesAsync(Database virtualDatabase, ConfiguracoesAtividade configuracoesAtividade)
    {

        var clientesIDs = virtualDatabase.Clientes.Select(x => x.ID).ToList();

        // Only customers with sales that have items appear here, which is why the lookup inside
        // the loop falls back to an empty list.
        var vendasProdutosPorCliente = GetVendasProdutosPorCliente(virtualDatabase, clientesIDs);
        var vendasPorCliente = GetVendasPorCliente(virtualDatabase, clientesIDs);
        // Yields one latest emission date per customer with sales, which the batch last-purchase
        // rating below measures against the end of the database's permitted period.
        var vendasDates = GetLastVendaPerClient(vendasPorCliente);

        var avaliacoesUltimaCompra = UltimaCompraFactory.GetAvaliacaoClientes(vendasDates, virtualDatabase.PeriodoPermitido.Final);

        // The PLINQ query runs to completion before this method returns, so the returned task is
        // already finished and the caller is held for the whole computation.
        // A customer without sales has nothing to rate, as in the single-customer view, so it is left out.
        return await Task.FromResult(virtualDatabase.Clientes
        .Where(vendasPorCliente.ContainsKey)
        .AsParallel()
        .Select(cliente =>
        {
            // This indexer cannot miss because the Where above keeps only customers present in
            // vendasPorCliente.
            var vendasCliente = vendasPorCliente[cliente];
            var vendasProdutosCliente = vendasProdutosPorCliente.GetValueOrDefault(cliente) ?? new List<VendaProduto>();

            // Max cannot see an empty list, since every list comes from a GroupBy group and so
            // holds at least one sale.
            var ultimaCompra = vendasCliente.Max(x => x.Emissao);
            var ticketMedio = TicketMedioFactory.GetAvaliacaoCliente(vendasCliente, vendasProdutosCliente, virtualDatabase, cliente.ID, ultimaCompra);

            var avaliacao = new Dictionary<eTipoAvaliacaoInteligente, global::Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao.AvaliacaoItem>
            {
                // The batch result is looked up by the same Cliente instance used as the key in
                // vendasPorCliente.
                [eTipoAvaliacaoInteligente.UltimaCompra] = avaliacoesUltimaCompra[cliente],
                [eTipoAvaliacaoInteligente.TicketMedio] = ticketMedio,
                [eTipoAvaliacaoInteligente.Frequencia] = FrequenciaFactory.GetAvaliacaoCliente(vendasCliente, virtualDatabase),
                [eTipoAvaliacaoInteligente.Crescimento] = CrescimentoFactory.GetAvaliacaoCliente(vendasCliente, vendasProdutosCliente, virtualDatabase),
                [eTipoAvaliacaoInteligente.MixDeProdutos] = MixProdutosFactory.GetAvaliacaoCliente(vendasCliente, vendasProdutosCliente, virtualDatabase, cliente.ID)
            };

            // The tuple field ClienteID holds the Cliente object, so the returned dictionary is
            // keyed by that object.
            return (ClienteID: cliente, Avaliacao: avaliacao);
        })
        .ToDictionary(x => x.ClienteID, x => x.Avaliacao));
    }

    public static async Task<List<global::Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao.AvaliacaoItem>> GetAvaliacaoClienteAsync(Database virtualDatabase, ConfiguracoesAtividade configuracoesAtividade, int clienteID)
    {
        ArgumentNullExceptionExtensions.ThrowIfNull(virtualDatabase, configuracoesAtividade, clienteID);

        var vendas = virtualDatabase.TodasVendas.Where(v => v.ClienteID == clienteID).ToList();
        // The inner join keeps only items whose VendaID matches one of this customer's sales. A
        // customer with no sales therefore sends two empty lists to the factories instead of being
        // skipped.
        var vendasProdutos = virtualDatabase.TodasVendasProduto.Join(vendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => vendaProduto).ToList();

        // Task.WhenAll returns results in argument order, so the list reads last purchase, ticket,
        // frequency, growth, mix. All five tasks share the same two lists.
        return (await Task.WhenAll(
            Task.Run(() => UltimaCompraFactory.GetAvaliacaoCliente(vendas, virtualDatabase)),
            Task.Run(() => TicketMedioFactory.GetAvaliacaoCliente(vendas, vendasProdutos, virtualDatabase, clienteID)),
            Task.Run(() => FrequenciaFactory.GetAvaliacaoCliente(vendas, virtualDatabase)),
            Task.Run(() => CrescimentoFactory.GetAvaliacaoCliente(vendas, vendasProdutos, virtualDatabase)),
            Task.Run(() => MixProdutosFactory.GetAvaliacaoCliente(vendas, vendasProdutos, virtualDatabase, clienteID))))
            .ToList();
    }

    /// <summary>
    /// Inner joins drop customers without sales and sales without items. A customer with two sales
    /// holding 3 and 0 items maps to a list of those 3 items.
    /// </summary>
    internal static Dictionary<Cliente, List<VendaProduto>> GetVendasProdutosPorCliente(Database virtualDatabase, List<int> clientesIDs)
    {
        return virtualDatabase.Clientes
        .Join(clientesIDs, cliente => cliente.ID, clienteID => clienteID, (cliente, clienteID) => (cliente, clienteID))
        .Join(virtualDatabase.TodasVendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => (a.cliente, venda))
        .Join(virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => (a.cliente, a.venda, vendaProduto))
        .GroupBy(a => a.cliente, a => a.vendaProduto)
        .Select(g => (Cliente: g.Key, VendasProdutos: g.ToList()))
        .ToDictionary(x => x.Cliente, x => x.VendasProdutos);
    }

    /// <summary>
    /// Same chain without the item join, so every customer with at least one sale appears with all
    /// of their sales.
    /// </summary>
    internal static Dictionary<Cliente, List<Venda>> GetVendasPorCliente(Database virtualDatabase, List<int> clientesIDs)
    {
        return virtualDatabase.Clientes
            .Join(clientesIDs, cliente => cliente.ID, clienteID => clienteID, (cliente, clienteID) => (cliente, clienteID))
            .Join(virtualDatabase.TodasVendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => (a.cliente, venda))
            .GroupBy(a => a.cliente, a => a.venda)
            .Select(g => (Cliente: g.Key, Vendas: g.ToList()))
            .ToDictionary(x => x.Cliente, x => x.Vendas);
    }

    /// <summary>
    /// Gives one tuple per dictionary entry. Sales emitted on d1 and a later d2 give d2.
    /// </summary>
    internal static List<(Cliente Cliente, DateOnly VendaDate)> GetLastVendaPerClient(Dictionary<Cliente, List<Venda>> vendasPorCliente)
    {
        return vendasPorCliente
        .Select(x => (Cliente: x.Key, VendaDate: x.Value.Max(a => a.Emissao)))
        .ToList();
    }
}
