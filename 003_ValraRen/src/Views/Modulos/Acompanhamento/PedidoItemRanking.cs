/*
 * Ranks the largest orders. It joins the sales with their product lines and with the database's
 * client, city, state and representative lists, adds up the line values for each order, and
 * numbers the orders from the highest total down. The result is a list of rows whose properties
 * can only be set when the row is created.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Views.Modulos.Acompanhamento
{
    public struct PedidoItemRanking
    {
        public int VendaID { get; init; }

        public string Nota { get; init; }

        public int Posicao { get; init; }

        public string Cliente { get; init; }

        public string Cidade { get; init; }

        public decimal Valor { get; init; }

        public string Representante { get; init; }

        /// <summary>
        /// Each Join is an inner join. An order whose client, city, state or representative is not
        /// found in those lists is left out of the ranking, and an order with no product lines is
        /// left out too.
        /// </summary>
        public static List<PedidoItemRanking> GetMaioresPedidos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, int quantidadeItens)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));
            ArgumentNullException.ThrowIfNull(vendas, nameof(vendas));
            ArgumentNullException.ThrowIfNull(vendasProdutos, nameof(vendasProdutos));

            // When the database holds no data, the ranking is empty, whatever the lists passed in
            // contain.
            if (!virtualDatabase.PossuiValor)
            {
                return new List<PedidoItemRanking>();
            }

            // This counter is captured by the projection below. LINQ runs lazily, so the counter
            // only increases as the sorted rows are read: the largest order gets 1, the next gets
            // 2, and so on. Orders with equal totals keep their input order.
            int posicao = 0;

            // Lines are grouped per order together with its client, representative, city and
            // state, and Valor is the sum of those lines. Take runs after numbering, so a
            // quantidadeItens of zero or less gives an empty list.
            return vendas
                .Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .Join(virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .Join(virtualDatabase.CidadesForaPeriodo, a => a.cliente.CidadeID, cidade => cidade.ID, (a, cidade) => new { a, cidade })
                .Join(virtualDatabase.EstadosForaPeriodo, a => a.cidade.EstadoID, estado => estado.ID, (a, estado) => new { a, estado })
                .Join(virtualDatabase.RepresentantesForaPeriodo, a => a.a.a.a.venda.RepresentanteID, representate => representate.ID, (a, representate) => new { a, representate })
                .GroupBy(g => new { g.a.a.a.a.venda, g.a.a.a.cliente, g.representate, g.a.a.cidade, g.a.estado }, g => g.a.a.a.a.vendaProduto)
                .Select(g => new { g, valor = g.Sum(v => v.Valor) })
                .OrderByDescending(a => a.valor)
                .Select(a => new PedidoItemRanking
                {
                    VendaID = a.g.Key.venda.ID,
                    Nota = a.g.Key.venda.Nota,
                    Posicao = ++posicao,
                    Cliente = a.g.Key.cliente.Nome,
                    Cidade = $"{a.g.Key.cidade.Nome} - {a.g.Key.estado.Nome}",
                    Valor = a.valor,
                    Representante = a.g.Key.representate.Nome
                })
                .Take(quantidadeItens)
                .ToList();
        }
    }
}
