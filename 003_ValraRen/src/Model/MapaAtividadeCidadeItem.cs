/*
 * Builds one map row per city and activity type. Cities are joined to the caller's activity types,
 * then through clients, sales, sale products, states and representatives. Only sales issued on or
 * before the selected end date are kept, and rows are grouped by city, state name and type
 * element. Each group gives sale totals, an average ticket, a distinct client count, a sorted list
 * of representative names, and coordinates taken from a located client. The query runs on a
 * background task so callers can await it.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ValraRen.Model
{
    public class MapaAtividadeCidadeItem : ILocalizavel
    {
        public int CidadeID { get; set; }
        public string Nome { get; set; }
        public eTipoAtividade Tipo { get; set; }
        public string Estado { get; set; }
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        public DateOnly UltimaVenda { get; set; }

        public decimal ValorUltimaVenda { get; set; }
        public decimal ValorTotal { get; set; }
        public decimal TicketMedio { get; set; }
        public int Clientes { get; set; }
        public string Representantes { get; set; }

        /// <summary>
        /// True only when some client in the group has a non-default location precision; otherwise
        /// Latitude and Longitude fall back to "0".
        /// </summary>
        public bool Localizada { get; set; }

        public string Status { get; set; }


        public static async Task<IEnumerable<MapaAtividadeCidadeItem>> ListaAsync(Database virtualDatabase, IEnumerable<ElementoTipoAtividade> cidadesTipos)
        {
            if (virtualDatabase == null) throw new ArgumentException(nameof(virtualDatabase));
            if (cidadesTipos == null) throw new ArgumentException(nameof(cidadesTipos));

            // Checks Vendas, a different collection from the VendasForaPeriodo joined below; when
            // Vendas is empty the query is skipped and an empty list is returned.
            if (!virtualDatabase.Vendas.Any())
                return new List<MapaAtividadeCidadeItem>(); // Return an empty list if no data

            return await Task.Run(() =>
            {

                // All joins are inner joins, so a city appears only if it has a matching type
                // element, a client with a sale that has product lines, a state and a
                // representative. Each grouped element is one sale-product row, so a sale with
                // three products appears three times.
                return (from cidades in virtualDatabase.CidadesForaPeriodo
                            join tipos in cidadesTipos on cidades.ID equals tipos.ElementoID
                            join clientes in virtualDatabase.ClientesForaPeriodo on cidades.ID equals clientes.CidadeID
                            join vendas in virtualDatabase.VendasForaPeriodo on clientes.ID equals vendas.ClienteID
                            join vendasProdutos in virtualDatabase.VendasProdutoForaPeriodo on vendas.ID equals vendasProdutos.VendaID
                            join estados in virtualDatabase.EstadosForaPeriodo on cidades.EstadoID equals estados.ID
                            join representantes in virtualDatabase.RepresentantesForaPeriodo on vendas.RepresentanteID equals representantes.ID
                            where vendas.Emissao <= virtualDatabase.DataFinalSelecionada
                            group new
                            {
                                vendas,
                                vendasProdutos,
                                clientes,
                                representantes
                            }
                            by new
                            {
                                // The whole type element is part of the key and is compared with
                                // its own Equals, so a city matched by two type elements yields
                                // two rows.
                                CidadeID = cidades.ID,
                                Cidade = cidades.Nome,
                                Estado = estados.Nome,
                                Tipo = tipos
                            } into g
                            select new
                            {
                                g,
                                clienteComLocalizacao = g.Select(s => s.clientes).FirstOrDefault(c => c.PrecisaoLocalizacaoID != default(PrecisaoLocalizacao))
                            } into a
                            select new
                            {
                                a,
                                valorTotal = a.g.Sum(v => v.vendasProdutos.Valor)
                            } into a
                            select new
                            {
                                a,
                                pedidos = a.a.g.Select(v => v.vendas.ID).Distinct().Count()
                            } into a
                            select new MapaAtividadeCidadeItem()
                            {
                                Nome = a.a.a.g.Key.Cidade,
                                Estado = a.a.a.g.Key.Estado,
                                UltimaVenda = a.a.a.g.Key.Tipo.UltimaVenda,
                                ValorUltimaVenda = a.a.a.g.Where(v => v.vendas.Emissao == a.a.a.g.Key.Tipo.UltimaVenda).Sum(v => v.vendasProdutos.Valor),
                                ValorTotal = a.a.valorTotal,
                                TicketMedio = (a.a.valorTotal / a.pedidos),
                                Clientes = a.a.a.g.Select(v => v.clientes.ID).Distinct().Count(),
                                Representantes = string.Join(", ", a.a.a.g.Select(v => v.representantes.Nome).Distinct().OrderBy(r => r)),
                                CidadeID = a.a.a.g.Key.CidadeID,
                                Latitude = a.a.a.clienteComLocalizacao?.Latitude ?? "0",
                                Longitude = a.a.a.clienteComLocalizacao?.Longitude ?? "0",
                                Tipo = a.a.a.g.Key.Tipo.TipoAtividade,
                                Localizada = a.a.a.clienteComLocalizacao != null,
                                Status = a.a.a.g.Key.Tipo.Status
                            });
            });

        }
    }
}
