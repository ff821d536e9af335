/*
 * Computes, for each customer, how many distinct sale dates they bought on and the average number
 * of days between those dates. Sale lines are summed per customer and emission date, and dates
 * whose total is below a minimum are dropped. Customers with too few remaining dates are then
 * removed, and each remaining customer's first-to-last span is divided by the number of gaps
 * between its dates. The two intermediate lists are built eagerly, but the returned sequence is
 * lazy and is only computed when enumerated.
 */
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Services;

public static class FrequenciaService
{
    /// <summary>
    /// Null options, or any member left unset, means no minimum daily value, no minimum day count,
    /// and returns excluded.
    /// </summary>
    public readonly struct FrequenciaCompraClientesEmDiasOptions
    {
        public decimal ValorMinimoDia { get; init; }
        public int     NumeroMinimoDeDiasComCompras { get; init; }
        public bool    ContarDevolucoesComoVendas { get; init; } 
    }
    
    /// <summary>
    /// Dias holds the count of distinct purchase dates, not the span between them, while Frequencia
    /// is the average gap in days between those dates.
    /// </summary>
    public readonly struct FrequenciaCompraClientesEmDiasResponse
    {
        public int    ClienteID { get; init; }
        public double Frequencia { get; init; }
        public int    Dias { get; init; }
    }


    public static IEnumerable<FrequenciaCompraClientesEmDiasResponse> GetFrequenciaCompraClientesEmDias(Database database, FrequenciaCompraClientesEmDiasOptions? options)
    {
        // Conta cada dia de compra até no máx 1 venda para cada cliente
        var valorMinimoDia               = options?.ValorMinimoDia ?? 0;
        var numeroMinimoDeDiasComCompras = options?.NumeroMinimoDeDiasComCompras ?? 0;
        var contarDevolucoesComoVendas   = options?.ContarDevolucoesComoVendas ?? false;

        // This is an inner join, so a sale with no product lines contributes nothing. A day's
        // total is the sum of its lines' Valor, and a day below ValorMinimoDia is dropped here, so
        // it also never counts toward the minimum number of days below.
        var valoresVendasPorClienteDiaCompleto = database.Vendas
                                                         .Join(database.VendasProduto,
                                                               venda => venda.ID,
                                                               vendaProduto => vendaProduto.VendaID,
                                                               (venda, vendaProduto) => new
                                                               {
                                                                   venda,
                                                                   vendaProduto
                                                               })
                                                         .Where(a => !a.venda.Devolucao || contarDevolucoesComoVendas)
                                                         .GroupBy(a => new
                                                         {
                                                             a.venda.ClienteID,
                                                             a.venda.Emissao
                                                         },
                                                                  a => a.vendaProduto.Valor)
                                                         .Select(g => new
                                                         {
                                                             g.Key.ClienteID,
                                                             g.Key.Emissao,
                                                             ValorDia = g.Sum()
                                                         })
                                                         .Where(x => x.ValorDia >= valorMinimoDia)
                                                         .ToList();

        // Counts the distinct Emissao values left for each customer. With the default minimum of
        // 0, every customer with at least one qualifying date passes.
        var clientesRecorrentes = valoresVendasPorClienteDiaCompleto
                                 .GroupBy(venda => venda.ClienteID,
                                          venda => venda.Emissao)
                                 .Where(g => g.Distinct()
                                              .Count() >= numeroMinimoDeDiasComCompras)
                                 .Select(g => g.Key)
                                 .ToList();  // removendo clientes que não comprarm o mínimo de dias

        
        // Example: dates Jan 1, Jan 11 and Jan 31 give a 30-day span over 3 dates, so Frequencia
        // is 30 / (3 - 1) = 15 and Dias is 3. A single date gives 0 / 1 = 0, because the Math.Max
        // guard avoids dividing by zero. The customer keys come from GroupBy, so each day row
        // matches at most one key and no row is duplicated.
        return valoresVendasPorClienteDiaCompleto
              .Join(clientesRecorrentes, 
                    valorClienteDia => valorClienteDia.ClienteID, 
                    cliente => cliente, 
                    (valorClienteDia, cliente) => new
               {
                   valorClienteDia
               })
              .GroupBy(a => a.valorClienteDia.ClienteID,
                       a => a.valorClienteDia.Emissao)
              .Select(g => new
               {
                   g,
                   primeiroDia = g.Min(x => x)
               })
              .Select(a => new
               {
                   a,
                   ultimoDia = a.g.Max(x => x)
               })
              .Select(a => new
               {
                   a,
                   dias      = a.ultimoDia.Subtract(a.a.primeiroDia).Days,
               })
              .Select(a => new
               {
                   a,
                   diasComVendas = a.a.a.g.Distinct().Count()
               })
              .Select(a => new FrequenciaCompraClientesEmDiasResponse
               {
                   ClienteID = a.a.a.a.g.Key,
                   Dias = a.diasComVendas,
                   Frequencia = Convert.ToDouble(a.a.dias) / Math.Max(1, a.diasComVendas - 1)
               });
    }
}
