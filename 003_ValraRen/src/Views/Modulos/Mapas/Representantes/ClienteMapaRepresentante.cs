/*
 * Builds one map record per client and representative by joining clients with their sales, sale
 * items, city, state and representative, then aggregating the sales into totals, dates and order
 * counts. ListaAsync builds the whole LINQ query inside Task.Run and returns the projected
 * sequence. The query is not materialized there, so it actually runs each time the caller
 * enumerates the result. The instance properties are only filled by that projection.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using static Dapper.SqlMapper;
using ValraRen.Services;

namespace ValraRen.Views.Modulos.Mapas.Representantes
{
    /// <summary>
    /// Because the grouping key includes the representative name, a client served by two
    /// representatives produces two records, each with only that representative's sales.
    /// </summary>
    public class ClienteMapaRepresentante : ILocalizavel
    {
        public int ClienteID { get; set; }
        public string Cliente { get; set; }
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        public string Endereco { get; set; }
        public string Cidade { get; set; }
        public string Estado { get; set; }
        public string Email { get; set; }
        public string Telefone { get; set; }
        public string Observacoes { get; set; }
        public string Representante { get; set; }
        public decimal ValorTotal { get; set; }
        public decimal TicketMedio { get; set; }
        public decimal ValorUltimaVenda { get; set; }
        /// <summary>
        /// Taken from the latest sale emission date in the client's group; ValorUltimaVenda is tied
        /// to this exact date.
        /// </summary>
        public DateOnly DataUltimaVenda { get; set; }
        public string GooglePlaceID { get; set; }
        public int Pedidos { get; set; }
        public DateOnly PrimeiraVenda { get; set; }
        public PrecisaoLocalizacao PrecisaoLocalizacao { get; set; }
        /// <summary>
        /// Purchase interval in whole days, computed from the order count and first and last sale
        /// dates.
        /// </summary>
        public int DiasEntrePedidos { get; set; }



        /// <summary>
        /// Database is read only inside the background task; callers should await before touching
        /// the result.
        /// </summary>
        public async static Task<IEnumerable<ClienteMapaRepresentante>> ListaAsync(Database database)
        {
            return await Task.Run(() =>
            {

                // Every join is an inner join, so clients with no sale, sales with no items, or
                // rows missing a city, state or representative match are dropped. Each joined row
                // is one sale item, so the sale's fields repeat once per item.
                var clientes = database.Clientes
                         .Join(database.Vendas, c => c.ID, v => v.ClienteID, (c, v) => new { c, v })
                         .Join(database.VendasProduto, a => a.v.ID, vp => vp.VendaID, (a, vp) => new { a, vp })
                         .Join(database.Cidades, a => a.a.c.CidadeID, cidade => cidade.ID, (a, cidade) => new { a, cidade })
                         .Join(database.Estados, a => a.cidade.EstadoID, estado => estado.ID, (a, estado) => new { a, estado })
                         .Join(database.Representantes, a => a.a.a.a.v.RepresentanteID, representante => representante.ID, (a, representante) => new { a, representante })
                         .Select(a => new
                         {
                             ClienteID = a.a.a.a.a.c.ID,
                             Cliente = a.a.a.a.a.c.Nome,
                             a.a.a.a.a.c.Latitude,
                             a.a.a.a.a.c.Longitude,
                             a.a.a.a.a.c.Endereco,
                             Cidade = a.a.a.cidade.Nome,
                             Estado = a.a.estado.Nome,
                             a.a.a.a.a.c.Email,
                             a.a.a.a.a.c.Telefone,
                             a.a.a.a.a.c.Observacoes,
                             Representante = a.representante.Nome,
                             PrecisaoLocalizacao = a.a.a.a.a.c.PrecisaoLocalizacaoID,
                             a.a.a.a.a.c.GooglePlaceID,
                             a.a.a.a.vp,
                             a.a.a.a.a.v
                         })
                         .GroupBy(g => new { g.ClienteID, g.Cliente, g.Latitude, g.Longitude, g.Endereco, g.Cidade, g.Estado, g.Email, g.Telefone, g.Observacoes, g.Representante, g.PrecisaoLocalizacao, g.GooglePlaceID });


                // Each Select wraps the previous anonymous object, which is why later members are
                // reached through chains like a.a.a.a.g.
                var clientesMapa = clientes
                    .Select(g => new
                        {
                            g,
                            dataUltimaVenda = g.Max(v => v.v.Emissao)
                        })
                    .Select(a => new
                        {
                            a,
                            pedidos = a.g.Select(v => v.v.ID).Distinct().Count()
                        })
                    .Select(a => new
                    {
                        a,
                        valor = a.a.g.Sum(v => v.vp.Valor)
                    })
                    .Select(a => new
                    {
                        a,
                        dataPrimeiraVenda = a.a.a.g.Min(v => v.v.Emissao)
                    })
                    .Select(a => new ClienteMapaRepresentante
                        {
                            ClienteID = a.a.a.a.g.Key.ClienteID,
                            Cliente = a.a.a.a.g.Key.Cliente,
                            Latitude = a.a.a.a.g.Key.Latitude,
                            Longitude = a.a.a.a.g.Key.Longitude,
                            Endereco = a.a.a.a.g.Key.Endereco,
                            Cidade = a.a.a.a.g.Key.Cidade,
                            Estado = a.a.a.a.g.Key.Estado,
                            Email = a.a.a.a.g.Key.Email,
                            Telefone = a.a.a.a.g.Key.Telefone,
                            Observacoes = a.a.a.a.g.Key.Observacoes,
                            Representante = a.a.a.a.g.Key.Representante,
                            ValorTotal = a.a.valor,
                            DataUltimaVenda = a.a.a.a.dataUltimaVenda,
                            ValorUltimaVenda = a.a.a.a.g
                            .Where(v => v.v.Emissao == a.a.a.a.dataUltimaVenda)
                            .Sum(vp => vp.vp.Valor),
                            TicketMedio = a.a.valor / (decimal)a.a.a.pedidos,
                            PrecisaoLocalizacao = a.a.a.a.g.Key.PrecisaoLocalizacao,
                            GooglePlaceID = a.a.a.a.g.Key.GooglePlaceID,
                            Pedidos = a.a.a.pedidos,
                            PrimeiraVenda = a.dataPrimeiraVenda,
                            DiasEntrePedidos = Convert.ToInt32(CalculadoraKPI.FrequenciaCompraEmDias(a.a.a.pedidos, a.dataPrimeiraVenda, a.a.a.a.dataUltimaVenda))
                    
                });
                return clientesMapa;
            });
        }


        public Task<string> GerarMapaOnlineAsync(string guidCliente)
        {
            throw new NotImplementedException();
        }
    }
}
