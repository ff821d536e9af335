/*
 * Holds one sale line as an entity of its own type: its sale, its product, its measured amounts
 * and its money values. In the pairing and listing methods a line stands for itself, so no other
 * entity is looked up, and the Lista overloads return the lines they receive. Amounts are fixed
 * once built, while the money values and Devolucao can be reassigned from inside the assembly.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;
using System.Text.Json.Serialization;
using System.Collections.Generic;

namespace ValraRen.VirtualDatabase.DataModel
{
    public class VendaProduto : Entidade
    {
        /// <summary>
        /// Key matched against Venda.ID when lines are joined to their sales, both here and in the
        /// Campo classes.
        /// </summary>
        public int VendaID { get; init; }
        public int ProdutoID { get; init; }
        /// <summary>
        /// The four amounts are init-only, so they are set when the line is built or cloned and
        /// stay fixed afterwards.
        /// </summary>
        public double Quantidade { get; init; }
        public double Litros { get; init; }
        public double Quilos { get; init; }
        public double Metros { get; init; }

        /// <summary>
        /// The money values are decimal with internal setters, so code in this assembly can
        /// overwrite them on a stored line. Clone copies them as they stand at that moment.
        /// </summary>
        public decimal Valor { get; internal set; }
        public decimal Rentabilidade { get; internal set; }
        public decimal Valor1 { get; internal set; }
        public decimal Valor2 { get; internal set; }
        public decimal Valor3 { get; internal set; }
        public decimal Valor4 { get; internal set; }
        public decimal Valor5 { get; internal set; }
        public bool Devolucao { get; internal set; }

        public override eTipo Tipo => eTipo.VendaProduto;

        /// <summary>
        /// Returns the same label for every line, whatever its ID or product.
        /// </summary>
        public override string ToString()
        {
            return ("Item de pedido");
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase)
        {
            return virtualDatabase.VendasProduto;
        }

        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
        {
            return virtualDatabase.TodasVendasProduto;
        }

        /// <summary>
        /// Returns the argument itself with no filtering or removal of duplicates, unlike the Campo
        /// classes, which map lines to distinct entries.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        {
            return vendasProduto;
        }

        /// <summary>
        /// Copies the four base fields and all fourteen declared here. An object initializer may
        /// set init-only properties, so a plain new object can carry them over.
        /// </summary>
        public override Entidade Clone()
        {
            return new VendaProduto()
            {
                ID = ID,
                Nome = Nome,
                Visivel = Visivel,
                VisivelForaDoPeriodo = VisivelForaDoPeriodo,
                VendaID = VendaID,
                ProdutoID = ProdutoID,
                Quantidade = Quantidade,
                Litros = Litros,
                Quilos = Quilos,
                Metros = Metros,
                Valor = Valor,
                Rentabilidade = Rentabilidade,
                Valor1 = Valor1,
                Valor2 = Valor2,
                Valor3 = Valor3,
                Valor4 = Valor4,
                Valor5 = Valor5,
                Devolucao = Devolucao,
            };
        }

        /// <summary>
        /// Each line is paired with itself.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) =>
            await Task.Run(() =>
                (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                .Select(vendaProduto => new EntidadeVendaProduto { Entidade = vendaProduto, VendaProduto = vendaProduto }));

        /// <summary>
        /// Each line is paired with itself, kept when its sale was issued between inicio and fim,
        /// both inclusive.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim) =>
            await Task.Run(() =>
                (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto).Join(
                    apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas,
                    vp => vp.VendaID, v => v.ID, (vendaProduto, venda) => new { vendaProduto, venda })
                .Where(a => a.venda.Emissao >= inicio && a.venda.Emissao <= fim)
                .Select(a => new EntidadeVendaProduto { Entidade = a.vendaProduto, VendaProduto = a.vendaProduto }));

        /// <summary>
        /// The given lines whose sale is among vendas, each paired with itself.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados) =>
            vendasProdutos.Join(vendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID,
                (vendaProduto, venda) => new EntidadeVendaProduto { Entidade = vendaProduto, VendaProduto = vendaProduto });

        /// <summary>
        /// Returns the lines unchanged, without narrowing them to those whose sale is in vendas.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
        {
            return vendasProduto;
        }
    }
}
