using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

using System;
using System.Collections.Generic;

using System.Linq;
using System.Threading.Tasks;

#pragma warning disable CS1591

namespace ValraRen.VirtualDatabase.DataModel
{
    /// <summary>
    /// Overrides the Entidade members with channel-specific collections and joins, and Tipo always
    /// reports eTipo.Canal.
    /// </summary>
    public class Canal : Entidade
    {
        #region Propriedades

        /// <summary>
        /// Tipo da entidade
        /// </summary>
        public override eTipo Tipo { get { return eTipo.Canal; } }
        #endregion
        #region Métodos

        public override IEnumerable<Entidade> Lista(Database virtualDatabase)
        {
            return virtualDatabase.Canais;
        }

        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
        {
            return virtualDatabase.TodosCanais;
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        {
            return (from a in

                        (from b in vendasProduto
                         join c in virtualDatabase.TodasVendas on b.VendaID equals c.ID
                         select new { vp = b, v = c })
                    join d in virtualDatabase.TodosCanais on a.v.CanalID equals d.ID
                    select d).Distinct();
        }

        
        /// <summary>
        /// Pairs every item with a new Canal carrying the ID and Nome of its sale's channel. LINQ
        /// defers the query, so Task.Run only builds it and the joins run when the caller
        /// enumerates the result. For example, an item with VendaID 7, sale 7 with CanalID 3 and
        /// channel 3 give one row whose Entidade has ID 3.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
        {
            return await Task.Run(() =>
            {
                return from a in (from a in (from vendasProdutos in apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto
                                             join vendas in apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas on
                                             new
                                             {
                                                 // Single-property anonymous keys compare by value,
                                                 // so this join matches exactly as comparing VendaID
                                                 // with ID directly would.
                                                 VendaID = vendasProdutos.VendaID
                                             }
                                             equals
                                             new
                                             {
                                                 VendaID = vendas.ID
                                             }
                                             select new
                                             {
                                                 vendasProdutos,
                                                 vendas
                                             })
                                  join canais in apenasFiltrados ? virtualDatabase.Canais : virtualDatabase.TodosCanais
                                  on new
                                  {
                                      // With apenasFiltrados true, a sale whose CanalID is not in
                                      // Canais is dropped here along with all of its items.
                                      CanalID = a.vendas.CanalID
                                  }
                                  equals
                                  new
                                  {
                                      CanalID = canais.ID
                                  }
                                  select new
                                  {
                                      a.vendasProdutos,
                                      a.vendas,
                                      canais
                                  })
                       select new EntidadeVendaProduto{
                           // Only ID and Nome are set on this Canal; Visivel and
                           // VisivelForaDoPeriodo are not copied, unlike Clone.
                           Entidade = new Canal{
                               ID = a.canais.ID,
                               Nome = a.canais.Nome
                           },
                           VendaProduto = a.vendasProdutos
                       };
            });
        }

        /// <summary>
        /// Uses the same two joins as the overload above, then filters on the sale's Emissao. Both
        /// bounds are inclusive: when inicio equals fim, only sales issued that day remain, and
        /// when inicio is after fim, no row passes.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
        {
            return await Task.Run(() =>
            {
                return from a in (from a in (from vendasProdutos in apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto
                                             join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on
                                             new
                                             {
                                                 VendaID = vendasProdutos.VendaID
                                             }
                                             equals
                                             new
                                             {
                                                 VendaID = vendas.ID
                                             }
                                             select new
                                             {
                                                 vendasProdutos,
                                                 vendas
                                             })
                                  join canais in (apenasFiltrados ? virtualDatabase.Canais : virtualDatabase.TodosCanais)
                                  on new
                                  {
                                      CanalID = a.vendas.CanalID
                                  }
                                  equals
                                  new
                                  {
                                      CanalID = canais.ID
                                  }
                                  where a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim
                                  select new
                                  {
                                      a.vendasProdutos,
                                      a.vendas,
                                      canais
                                  })
                       select new EntidadeVendaProduto{
                           Entidade = new Canal{
                               ID = a.canais.ID,
                               Nome = a.canais.Nome
                           },
                           VendaProduto = a.vendasProdutos
                       };
            });
        }

        /// <summary>
        /// Retorna os Vendas Produtos de acordo com os Canais.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(
               Database virtualDatabase,
               List<Venda> vendas,
               List<VendaProduto> vendasProdutos,
               bool apenasFiltrados)
        {
            // The sales and items come from the caller's lists, and only the channel set depends
            // on apenasFiltrados. Channels join to sales by CanalID and sales to items by VendaID,
            // giving one row per matching item.
            return
                from a in
                    (from canal in (apenasFiltrados ? virtualDatabase.Canais : virtualDatabase.TodosCanais)
                     join venda in vendas on canal.ID equals venda.CanalID
                     select new { canal, venda })
                join vendaProduto in vendasProdutos on a.venda.ID equals vendaProduto.VendaID
                select
                new EntidadeVendaProduto
                {
                    Entidade = new Canal
                    {
                        ID = a.canal.ID,
                        Nome = a.canal.Nome
                    },
                    VendaProduto = vendaProduto
                };
        }

        /// <summary>
        /// Copies ID, Nome, Visivel and VisivelForaDoPeriodo into a new Canal, so setting these on
        /// the clone leaves this instance unchanged.
        /// </summary>
        public override Entidade Clone()
        {
            return new Canal
            {
                ID = ID,
                Nome = Nome,
                Visivel = Visivel,
                VisivelForaDoPeriodo = VisivelForaDoPeriodo
            };
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
        {
            return (from venda in vendas
                    join canal in virtualDatabase.TodosCanais on venda.CanalID equals canal.ID
                    select canal).Distinct();
        }
        #endregion
    }
}
