/*
 * Links Campo5 entries to sale lines through their sales, in both directions. The pairing queries
 * go from line to sale by VendaID and from sale to entry by Campo5ID. Every join is inner, so a
 * line whose sale or entry is missing drops out. The async overloads take the filtered or full
 * collection for all three sets from one flag, and the Lista overloads map lines or sales back to
 * distinct entries.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;
using System.Threading.Tasks;

namespace ValraRen.VirtualDatabase.DataModel
{
    public class VendaCampo4 : Entidade
    {
        public override eTipo Tipo => eTipo.VendaCampo4;

        public override IEnumerable<Entidade> Lista(Database virtualDatabase)
        {
            return virtualDatabase.VendasCampos4;
        }

        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
        {
            return virtualDatabase.TodasVendasCampos4;
        }

        public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
        {
            // Task.Run hands back a deferred query, so the joins run whenever the result is
            // enumerated. Each pair gets a new VendaCampo4 with only ID and Nome, so its
            // visibility flags stay at their defaults.
            return await Task.Run(() =>
                (
                    from vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                    join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on vendasProdutos.VendaID equals vendas.ID
                    join campos4 in (apenasFiltrados ? virtualDatabase.VendasCampos4 : virtualDatabase.TodasVendasCampos4) on vendas.Campo4ID equals campos4.ID
                    select new EntidadeVendaProduto()
                    {
                        Entidade = new VendaCampo4()
                        {
                            ID = campos4.ID,
                            Nome = campos4.Nome,
                        },
                        VendaProduto = vendasProdutos,
                    }
                )
            );
        }

        public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
        {
            // Filters on Emissao with both ends included. An equal inicio and fim keep one day,
            // and an inicio after fim keeps nothing.
            return await Task.Run(() =>
                (
                   from vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                   join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on vendasProdutos.VendaID equals vendas.ID
                   join campos4 in (apenasFiltrados ? virtualDatabase.VendasCampos4 : virtualDatabase.TodasVendasCampos4) on vendas.Campo4ID equals campos4.ID
                   where vendas.Emissao >= inicio && vendas.Emissao <= fim
                   select new EntidadeVendaProduto()
                   {
                       Entidade = new VendaCampo4()
                       {
                           ID = campos4.ID,
                           Nome = campos4.Nome,
                       },
                       VendaProduto = vendasProdutos,
                   }
               )
            );
        }

        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
        {
            // Starts from the entries, so pairs come out grouped by entry, and Entidade is the
            // stored entry itself rather than a copy. apenasFiltrados only narrows the entries,
            // because sales and lines are taken as given.
            return
            (
               from vendaCampo4 in (apenasFiltrados ? virtualDatabase.VendasCampos4 : virtualDatabase.TodasVendasCampos4)
               join venda in vendas on vendaCampo4.ID equals venda.Campo4ID
               join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
               select new EntidadeVendaProduto
               {
                   Entidade = vendaCampo4,
                   VendaProduto = vendaProduto
               }
            );
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        {
            // Uses the full sale and entry collections whatever the filters say. For example,
            // three lines on two sales that both carry Campo4ID 7 match entry 7 three times, and
            // Distinct keeps it once.
            return
            (
               from vendaProduto in vendasProduto
               join venda in virtualDatabase.TodasVendas on vendaProduto.VendaID equals venda.ID
               join campo4 in virtualDatabase.TodasVendasCampos4 on venda.Campo4ID equals campo4.ID
               select campo4
            ).Distinct();
        }

        /// <summary>
        /// Returns a detached copy, so changing its Visivel leaves the stored entry as it was.
        /// </summary>
        public override Entidade Clone()
        {
            return new VendaCampo4()
            {
                ID = ID,
                Nome = Nome,
                Visivel = Visivel,
                VisivelForaDoPeriodo = VisivelForaDoPeriodo
            };
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
        {
            // Each given sale maps to the entry its Campo4ID matches. A sale with no match adds
            // nothing, and Distinct keeps one result per entry.
            return
            (
               from venda in vendas
               join campo4 in virtualDatabase.TodasVendasCampos4 on venda.Campo4ID equals campo4.ID
               select campo4
            ).Distinct();
        }
    }
}
