/*
 * Builds one row per client for an ABC-curve map by joining the client's location and contact data
 * with that client's sales totals. Classes and positions are fetched first from CurvaABCService
 * and then joined into a grouped query over clients, sales, sale items, cities, states and
 * representatives. The rows come back sorted by total sales value, highest first.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ValraRen.Model
{
    /// <summary>
    /// Each instance is one client row: location and contact fields copied from the client record,
    /// followed by figures aggregated over all of that client's sale items.
    /// </summary>
    public class MapaCurvaABCCliente : ILocalizavel
    {
        public int ClienteID { get; set; }
        public string Cliente { get; set; }
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        /// <summary>
        /// Filled from the client's PrecisaoLocalizacaoID.
        /// </summary>
        public PrecisaoLocalizacao PrecisaoLocalizacao { get; set; }
        public string Endereco { get; set; }
        public string Cidade { get; set; }
        public string Estado { get; set; }
        public string Email { get; set; }
        public string Telefone { get; set; }
        public string Observacoes { get; set; }

        /// <summary>
        /// Classe and Posicao are copied from the classification service's output and are not
        /// recomputed here, so Posicao need not match the value-descending list order.
        /// </summary>
        public eClassificacaoABC Classe { get; set; }
        public int Posicao { get; set; }
        /// <summary>
        /// Sum of Valor over every sale item of every sale of the client.
        /// </summary>
        public decimal ValorTotal { get; set; }
        public decimal Rentabilidade { get; set; }
        public double Quantidade { get; set; }
        public double Litros { get; set; }
        public double Quilos { get; set; }
        public double Metros { get; set; }
        public decimal Valor1 { get; set; }
        public decimal Valor2 { get; set; }
        public decimal Valor3 { get; set; }
        public decimal Valor4 { get; set; }
        public decimal Valor5 { get; set; }
        /// <summary>
        /// ValorTotal divided by the number of distinct sales, e.g. three sales with items
        /// totalling 900 give 300; the divisor is at least 1 because a group only exists when it
        /// has a sale.
        /// </summary>
        public decimal TicketMedio { get; set; }
        /// <summary>
        /// Sums the items of every sale whose Emissao equals DataUltimaVenda, so several sales on
        /// that same date are added together.
        /// </summary>
        public decimal ValorUltimaVenda { get; set; }
        public DateOnly DataUltimaVenda { get; set; }
        /// <summary>
        /// Distinct representative names from the client's sales, sorted and joined with ", ".
        /// </summary>
        public string Representantes { get; set; }
        /// <summary>
        /// Echoes the classificarPor argument so each row records which criterion produced its
        /// class.
        /// </summary>
        public eTipoSelecao Tipo { get; set; }

        public static async Task<List<MapaCurvaABCCliente>> ListaAsync(Database database, eTipoSelecao classificarPor, int classeA, int classeB, int classeC)
        {
            var clientesTotal = database.Clientes.Count();

            // The classification list must be ready before the query starts, because the query
            // joins on it by ClienteID.
            var classificacoes = await CurvaABCService.GetClienteClassificacao(database, classeA, classeB, classeC, classificarPor);

            // All joins are inner, so a client with no sales, no classification, or a sale without
            // a matching representative, city or state drops out of the result; Task.Run keeps the
            // synchronous query off the calling thread.
            return await Task.Run(() => (
                from clientes in database.Clientes
                join vendas in database.Vendas on clientes.ID equals vendas.ClienteID
                join vendasProduto in database.VendasProduto on vendas.ID equals vendasProduto.VendaID
                join cidades in database.Cidades on clientes.CidadeID equals cidades.ID
                join estados in database.Estados on cidades.EstadoID equals estados.ID
                join classificacao in classificacoes
                on clientes.ID equals classificacao.ClienteID
                join representantes in database.Representantes on vendas.RepresentanteID equals representantes.ID
                group new { vendasProduto, vendas, representantes } by new { ClienteID = clientes.ID, Cliente = clientes.Nome, Latitude = clientes.Latitude, Longitude = clientes.Longitude, EnderecoOriginal = clientes.Endereco, Cidade = cidades.Nome, Estado = estados.Nome, Email = clientes.Email, Telefone = clientes.Telefone, Observacoes = clientes.Observacoes, Localizacao = clientes.PrecisaoLocalizacaoID, Classificacao = classificacao.Classificacao, Posicao = classificacao.Posicao } into g
                let dataUltimaVenda = g.Max(v => v.vendas.Emissao)
                let pedidos = g.Select(v => v.vendas.ID).Distinct().Count()
                let valor = g.Sum(v => v.vendasProduto.Valor)
                select new { g, dataUltimaVenda, pedidos, valor }).OrderByDescending(a => a.valor).Select(a => new MapaCurvaABCCliente
                {
                    ClienteID = a.g.Key.ClienteID,
                    Cliente = a.g.Key.Cliente,
                    Latitude = a.g.Key.Latitude,
                    Longitude = a.g.Key.Longitude,
                    Endereco = a.g.Key.EnderecoOriginal,
                    Cidade = a.g.Key.Cidade,
                    Estado = a.g.Key.Estado,
                    Email = a.g.Key.Email,
                    Telefone = a.g.Key.Telefone,
                    Observacoes = a.g.Key.Observacoes,
                    ValorTotal = a.valor,
                    Rentabilidade = a.g.Sum(v => v.vendasProduto.Rentabilidade),
                    Quantidade = a.g.Sum(v => v.vendasProduto.Quantidade),
                    Litros = a.g.Sum(v => v.vendasProduto.Litros),
                    Quilos = a.g.Sum(v => v.vendasProduto.Quilos),
                    Metros = a.g.Sum(v => v.vendasProduto.Metros),
                    Valor1 = a.g.Sum(v => v.vendasProduto.Valor1),
                    Valor2 = a.g.Sum(v => v.vendasProduto.Valor2),
                    Valor3 = a.g.Sum(v => v.vendasProduto.Valor3),
                    Valor4 = a.g.Sum(v => v.vendasProduto.Valor4),
                    Valor5 = a.g.Sum(v => v.vendasProduto.Valor5),
                    DataUltimaVenda = a.dataUltimaVenda,
                    ValorUltimaVenda = a.g.Where(v => v.vendas.Emissao == a.dataUltimaVenda).Sum(vp => vp.vendasProduto.Valor),
                    TicketMedio = a.valor / a.pedidos,
                    PrecisaoLocalizacao = a.g.Key.Localizacao,
                    Classe = a.g.Key.Classificacao,
                    Posicao = a.g.Key.Posicao,
                    Representantes = string.Join(", ", a.g.Select(v => v.representantes.Nome).Distinct().OrderBy(r => r)),
                    Tipo = classificarPor
                }).ToList());
        }
    }
}
