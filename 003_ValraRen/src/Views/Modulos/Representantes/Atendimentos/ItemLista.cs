/*
 * Builds one summary row per representative from the in-memory sales data of the selected period.
 * Lista first fetches opened-client totals per representative. It then joins every sale product
 * line to its sale and representative and left-joins those totals. Finally it groups the product
 * lines per representative to derive order, value, client and recency figures.
 */
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Representantes.Atendimentos;

public class ItemLista
{
    [PesquisavelNaView]
    public string Representante { get; init; } = string.Empty;
    public int RepresentanteID { get; init; }
    public int ClientesAtendidos { get; init; }
    /// <summary>
    /// IDs of the distinct clients with at least one sale; ClientesAtendidos is the length of this
    /// array.
    /// </summary>
    public int[] ClientesAtendidosIDs { get; init; } = [];
    public int ClientesAbertos { get; init; }
    public decimal ValorTotal { get; init; }
    public decimal TicketMedio { get; init; }
    public int Pedidos { get; init; }
    /// <summary>
    /// Distinct product lines divided by distinct orders, so 3 lines spread over 2 orders gives
    /// 1.5.
    /// </summary>
    public double ProdutosPorAtendimento { get; init; }
    public int ClientesNaUltimaSemana { get; init; }
    public int ClientesNoUltimoMes { get; init; }
    public DateOnly DataUltimoAtendimento { get; init; }
    /// <summary>
    /// The only settable property; Lista does not set it, so it starts false.
    /// </summary>
    public bool Visivel { get; set; }

    /// <summary>
    /// Returns a deferred query that runs on enumeration. The inner joins start from sales, so a
    /// representative without any sold product line gets no row. Each group holds at least one
    /// line, so Pedidos is never zero and the per-order division cannot divide by zero.
    /// </summary>
    public static async Task<IEnumerable<ItemLista>> Lista(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
    {
        var aberturasPorRepresentante = await GetClientesAbertosPorRepresentante(virtualDatabase);
        
        // Both windows count back from the end of the selected period rather than from today, and
        // the >= filters include that boundary day.
        var inicioUltimaSemana = virtualDatabase.PeriodoSelecionado.Final.ToDateTime(new TimeOnly()).AddDays(-7).ToDateOnly();
        var inicioUltimoMes = virtualDatabase.PeriodoSelecionado.Final.ToDateTime(new TimeOnly()).AddDays(-30).ToDateOnly();
        
        // Each joined row is one product line. DefaultIfEmpty keeps representatives that lack an
        // opening entry, and the default tuple then yields 0 for ClientesAbertos. The chained
        // Selects wrap each earlier result, which is why later fields are reached through a.a.a
        // paths.
        return virtualDatabase.Vendas
            .Join(
                virtualDatabase.VendasProduto,
                venda => venda.ID, 
                vendaProduto => vendaProduto.VendaID,
                (venda, vendaProduto) => new { venda, vendaProduto })
            .Join(
                virtualDatabase.Representantes,
                a => a.venda.RepresentanteID, 
                representante => representante.ID,
                (a, representante) => new { a.venda, a.vendaProduto, representante })
            .GroupJoin(
                aberturasPorRepresentante,
                a => a.representante.ID,
                clienteAberto => clienteAberto.Item1.ID,
                (a, x) => new { a, x })
            .SelectMany(a => a.x.DefaultIfEmpty(),
                (a, clienteAberto) => new { RepresentanteID = a.a.representante.ID, RepresentanteNome = a.a.representante.Nome, ClientesAbertos = clienteAberto.Item2, a.a.venda,  a.a.vendaProduto})
            .GroupBy(x => new { x.RepresentanteID, x.RepresentanteNome, x.ClientesAbertos }, y => new { VendaID = y.venda.ID, y.vendaProduto.Valor, ClienteID = y.venda.ClienteID, DataVenda = y.venda.Emissao, VendaProdutoID = y.vendaProduto.ID })
            .Select(g => new
            {
                g,
                pedidos = g.DistinctBy(x => x.VendaID).Count()
            }).Select(a => new
            {
                a,
                valorTotal = a.g.Sum(x => x.Valor)
            }).Select(a => new
            {
                a,
                primeiraVenda = a.a.g.Min(x => x.DataVenda)
            }).Select(a => new
            {
                a,
                ultimaVenda = a.a.a.g.Max(x => x.DataVenda)
            }).Select(a => new
            {
                a,
                clientesAtendidos = a.a.a.a.g.DistinctBy(x => x.ClienteID).Select(x => x.ClienteID).ToArray(),
            }).Select(a => new ItemLista
            {
                Representante = a.a.a.a.a.g.Key.RepresentanteNome,
                RepresentanteID = a.a.a.a.a.g.Key.RepresentanteID,
                ClientesAtendidos = a.clientesAtendidos.Length,
                ClientesAtendidosIDs = a.clientesAtendidos,
                ClientesAbertos = a.a.a.a.a.g.Key.ClientesAbertos,
                ValorTotal = a.a.a.a.valorTotal,
                TicketMedio = CalculadoraKPI.TicketMedio(a.a.a.a.valorTotal, a.a.a.a.a.pedidos),
                Pedidos = a.a.a.a.a.pedidos,
                ProdutosPorAtendimento = Convert.ToDouble(a.a.a.a.a.g.DistinctBy(x => x.VendaProdutoID).Count()) / a.a.a.a.a.pedidos,
                ClientesNaUltimaSemana = a.a.a.a.a.g.Where(x => x.DataVenda >= inicioUltimaSemana).DistinctBy(x => x.ClienteID).Count(),
                ClientesNoUltimoMes = a.a.a.a.a.g.Where(x => x.DataVenda >= inicioUltimoMes).DistinctBy(x => x.ClienteID).Count(),
                DataUltimoAtendimento = a.a.ultimaVenda
            });
    }

    /// <summary>
    /// Pairs each representative entity with its opened-client total for the selected period; Lista
    /// matches these pairs on Item1.ID.
    /// </summary>
    internal static async Task<IEnumerable<(Entidade, int)>> GetClientesAbertosPorRepresentante(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
    {
        return await AberturaClientesServices.GetTotalAbertoPorEntidade(new ValraRen.Model.Elemento.Representante(virtualDatabase), virtualDatabase, virtualDatabase.PeriodoSelecionado);
    }
}
