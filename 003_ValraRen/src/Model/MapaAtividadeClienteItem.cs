/*
 * Builds one map entry per client from the in-memory sales data, combining each client's sales,
 * address, representatives and a supplied activity classification. ListaAsync inner-joins sales to
 * their client, product lines, city, state, representative and the matching activity entry. It
 * keeps sales issued up to the database's selected end date and groups the resulting product-line
 * rows by client and activity data. Each group is then reduced to totals, an order count, an
 * average ticket and a sorted list of representative names. Only Latitude and Longitude can be
 * changed after construction; every other property is fixed when the item is created.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model;

public class MapaAtividadeClienteItem : ILocalizavel
{
    public string         Cliente            { get; init; }
    /// <summary>
    /// Activity type taken from the activity entry matched by client ID; it is part of the grouping
    /// key.
    /// </summary>
    public eTipoAtividade Tipo               { get; init; }
    /// <summary>
    /// Client ID, used both to join sales to clients and to match activity entries through their
    /// ElementoID.
    /// </summary>
    public int            ClienteID          { get; init; }
    /// <summary>
    /// Latitude and Longitude are copied as strings from the client record and are part of the
    /// grouping key; unlike the other properties they stay writable after construction.
    /// </summary>
    public string         Latitude           { get; set;  }
    public string         Longitude          { get; set;  }
    /// <summary>
    /// Filled from the client's PrecisaoLocalizacaoID field carried in the grouping key.
    /// </summary>
    public PrecisaoLocalizacao    PrecisaoLocalizacao { get; init; }
    public string         Endereco           { get; init; }
    public string         Cidade             { get; init; }
    public string         Estado             { get; init; }
    public string         Email              { get; init; }
    public string         Telefone           { get; init; }
    public string         Observacoes        { get; init; }
    /// <summary>
    /// Taken from the matched activity entry, not computed from the filtered sales; it also decides
    /// which sales count toward ValorUltimaVenda.
    /// </summary>
    public DateOnly       UltimaVenda        { get; init; }
    /// <summary>
    /// Sum of the product-line values of the client's sales whose Emissao equals UltimaVenda. If no
    /// filtered sale has that exact date, the Where matches nothing and the value is 0. Example:
    /// lines of 40 and 60 on a sale issued that day plus a 30 line from an earlier sale give 100.
    /// </summary>
    public decimal        ValorUltimaVenda   { get; init; }
    /// <summary>
    /// Total product-line value divided by the number of distinct sale IDs in the group. The
    /// divisor is never zero because every group has at least one row. Distinct is needed because
    /// each product line repeats its sale. Example: sale A with lines of 100 and 50 and sale B with
    /// a line of 30 give 180 / 2 = 90.
    /// </summary>
    public decimal        TicketMedio        { get; init; }
    /// <summary>
    /// Representative names of the client's sales, with duplicates removed, sorted and joined with
    /// ", ". Several sales by the same representative therefore yield a single name.
    /// </summary>
    public string         Representantes     { get; init; }
    /// <summary>
    /// ListaAsync always sets this to true, and because it is init-only it cannot be changed
    /// afterwards.
    /// </summary>
    public bool           Visivel            { get; init; }
    /// <summary>
    /// Status field of the matched activity entry.
    /// </summary>
    public string         Status             { get; init; }
    /// <summary>
    /// Sum of every product-line value in the group, the same total that is divided to get
    /// TicketMedio.
    /// </summary>
    public decimal        ValorTotal         { get; init; }


    /// <summary>
    /// Runs the whole query on a thread-pool thread so the WPF UI thread is not blocked. The result
    /// is materialized into a list inside Task.Run, so the joins run once, not on each enumeration.
    /// </summary>
    public static async Task<IEnumerable<MapaAtividadeClienteItem>> ListaAsync(Database                          virtualDatabase,
                                                                               IEnumerable<ElementoTipoAtividade> clientesTipos)
    {
        return await Task.Run(() =>
                              {
                                  // The inner joins drop any sale with no product lines and any
                                  // client without a matching city, state, representative or
                                  // activity entry, so such clients never appear. After the joins
                                  // each row is one product line, so a sale with three lines
                                  // contributes three rows; each group element keeps the line, its
                                  // sale and its representative. Because activity fields are in
                                  // the grouping key, a client with two differing activity entries
                                  // yields two items, and repeated entries repeat rows and add to
                                  // the sums. DataFinalSelecionada is read while the query runs.
                                  return virtualDatabase.VendasForaPeriodo
                                                        .Join(virtualDatabase.ClientesForaPeriodo,
                                                              vendas => vendas.ClienteID,
                                                              clientes => clientes.ID,
                                                              (vendas, clientes) => new { vendas, clientes })
                                                        .Join(virtualDatabase.VendasProdutoForaPeriodo,
                                                              a => a.vendas.ID,
                                                              vendasProduto => vendasProduto.VendaID,
                                                              (a, vendasProduto) => new { a, vendasProduto })
                                                        .Join(virtualDatabase.CidadesForaPeriodo,
                                                              a => a.a.clientes.CidadeID,
                                                              cidades => cidades.ID,
                                                              (a, cidades) => new { a, cidades })
                                                        .Join(virtualDatabase.EstadosForaPeriodo,
                                                              a => a.cidades.EstadoID,
                                                              estados => estados.ID,
                                                              (a, estados) => new { a, estados })
                                                        .Join(virtualDatabase.RepresentantesForaPeriodo,
                                                              a => a.a.a.a.vendas.RepresentanteID,
                                                              representantes => representantes.ID,
                                                              (a, representantes) => new { a, representantes })
                                                        .Join(clientesTipos,
                                                              a => a.a.a.a.a.clientes.ID,
                                                              ct => ct.ElementoID,
                                                              (a, ct) => new { a, ct })
                                                        .Where(a => a.a.a.a.a.a.vendas.Emissao <= virtualDatabase.DataFinalSelecionada)
                                                        .GroupBy(a => new
                                                                      {
                                                                          Cliente               = a.a.a.a.a.a.clientes.Nome,
                                                                          ClienteID             = a.a.a.a.a.a.clientes.ID,
                                                                          Latitude              = a.a.a.a.a.a.clientes.Latitude,
                                                                          Longitude             = a.a.a.a.a.a.clientes.Longitude,
                                                                          EnderecoOriginal      = a.a.a.a.a.a.clientes.Endereco,
                                                                          Cidade                = a.a.a.a.cidades.Nome,
                                                                          Estado                = a.a.a.estados.Nome,
                                                                          Email                 = a.a.a.a.a.a.clientes.Email,
                                                                          Telefone              = a.a.a.a.a.a.clientes.Telefone,
                                                                          Observacoes           = a.a.a.a.a.a.clientes.Observacoes,
                                                                          UltimaVenda           = a.ct.UltimaVenda,
                                                                          PrimeiraVenda         = a.ct.PrimeiraVenda,
                                                                          PenultimaVenda        = a.ct.PenultimaVenda,
                                                                          TipoAtividade         = a.ct.TipoAtividade,
                                                                          StatusAtividade       = a.ct.Status,
                                                                          PrecisaoLocalizacaoID = a.a.a.a.a.a.clientes.PrecisaoLocalizacaoID,
                                                                      },
                                                                 a => new
                                                                      {
                                                                          a.a.a.a.a.vendasProduto,
                                                                          a.a.a.a.a.a.vendas,
                                                                          a.a.representantes
                                                                      })
                                                        .Select(g => new
                                                                     {
                                                                         g,
                                                                         pedidos = g.Select(v => v.vendas.ID)
                                                                                    .Distinct()
                                                                                    .Count()
                                                                     })
                                                        .Select(a => new
                                                                     {
                                                                         a,
                                                                         valor = a.g.Sum(v => v.vendasProduto.Valor)
                                                                     })
                                                        .Select(a =>
                                                                    new MapaAtividadeClienteItem
                                                                    {
                                                                        ClienteID            = a.a.g.Key.ClienteID,
                                                                        Latitude             = a.a.g.Key.Latitude,
                                                                        Longitude            = a.a.g.Key.Longitude,
                                                                        PrecisaoLocalizacao  = a.a.g.Key.PrecisaoLocalizacaoID,
                                                                        Endereco             = a.a.g.Key.EnderecoOriginal,
                                                                        Cidade               = a.a.g.Key.Cidade,
                                                                        Estado               = a.a.g.Key.Estado,
                                                                        Email                = a.a.g.Key.Email,
                                                                        Telefone             = a.a.g.Key.Telefone,
                                                                        Observacoes          = a.a.g.Key.Observacoes,
                                                                        ValorTotal           = a.a.g.Sum(v => v.vendasProduto.Valor),
                                                                        UltimaVenda          = a.a.g.Key.UltimaVenda,
                                                                        Representantes       = string.Join(", ", a.a.g.Select(v => v.representantes.Nome).Distinct().OrderBy(r => r)),
                                                                        Status               = a.a.g.Key.StatusAtividade,
                                                                        Tipo                 = a.a.g.Key.TipoAtividade,
                                                                        ValorUltimaVenda     = a.a.g.Where(v => v.vendas.Emissao == a.a.g.Key.UltimaVenda).Sum(v => v.vendasProduto.Valor),
                                                                        Visivel              = true,
                                                                        Cliente              = a.a.g.Key.Cliente,
                                                                        TicketMedio          = a.valor / a.a.pedidos
                                                                    })
                                                        .ToList();
                              });
    }
}
