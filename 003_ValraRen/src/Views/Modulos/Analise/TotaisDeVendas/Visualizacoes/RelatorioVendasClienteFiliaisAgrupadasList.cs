/*
 * Holds one row of a sales report: totals for value, profitability, quantity, litres, kilos,
 * metres and five extra value columns, each paired with a float percentage, plus order, product,
 * margin, ticket, timing and location counts. A private static helper derives the value of the
 * sales issued on a given final date by summing the values of their product lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    public partial class RelatorioVendasClienteFiliaisAgrupadasList
    {
        public int ID { get; set; }
        public int Filiais { get; set; }
        public decimal Valor { get; set; }
        /// <summary>
        /// Each measure has its own float percentage companion; this class only stores it and never
        /// computes it.
        /// </summary>
        public float ValorPercentual { get; set; }
        public decimal Rentabilidade { get; set; }
        public float RentabilidadePercentual { get; set; }
        public double Quantidade { get; set; }
        public float QuantidadePercentual { get; set; }
        public double Litros { get; set; }
        public float LitrosPercentual { get; set; }
        public double Quilos { get; set; }
        public float QuilosPercentual { get; set; }
        public double Metros { get; set; }
        public float MetrosPercentual { get; set; }
        public decimal Valor1 { get; set; }
        public float Valor1Percentual { get; set; }
        public decimal Valor2 { get; set; }
        public float Valor2Percentual { get; set; }
        public decimal Valor3 { get; set; }
        public float Valor3Percentual { get; set; }
        public decimal Valor4 { get; set; }
        public float Valor4Percentual { get; set; }
        public decimal Valor5 { get; set; }
        public float Valor5Percentual { get; set; }
        public int Pedidos { get; set; }
        public float PedidosPercentual { get; set; }
        public int Produtos { get; set; }
        public float Margem { get; set; }
        public decimal TicketMedio { get; set; }
        /// <summary>
        /// Nullable, so a row can carry no interval at all.
        /// </summary>
        public double? DiasEntrePedidos { get; set; }
        public decimal ValorMedioPorMes { get; set; }
        public int TempoDeVida { get; set; }
        /// <summary>
        /// An unset DateOnly keeps its default of 1 January of year 1.
        /// </summary>
        public DateOnly UltimaVenda { get; set; }
        public decimal ValorUltimaVenda { get; set; }
        public int Cidades { get; set; }
        public int Estados { get; set; }

        /// <summary>
        /// Joins each sale to its product lines by sale ID, keeps the pairs whose sale was issued
        /// exactly on dataFinal, and adds up the line values. For example, a sale on dataFinal with
        /// lines of 10 and 15 gives 25. Sales from earlier dates are left out, as are sales with no
        /// lines. Empty lists give 0, and null lists throw.
        /// </summary>
        private static decimal CalculaValorUltimaVenda(List<Venda> vendas, List<VendaProduto> vendasProduto, DateOnly dataFinal)
        {
            return vendas
                .Join(
                    vendasProduto,
                    v => v.ID,
                    vp => vp.VendaID,
                    (v, vp) => new { v, vp }
                )
                .Where(a => a.v.Emissao == dataFinal)
                .Select(a => a.vp.Valor)
                .Sum(c => c);
        }
    }
}
