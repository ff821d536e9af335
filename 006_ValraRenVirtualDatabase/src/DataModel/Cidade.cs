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
    /// Overrides the Entidade members for cities, and Tipo always reports eTipo.Cidade.
    /// </summary>
    public class Cidade : Entidade
    {
        #region Propriedades

        /// <summary>
        /// Clone copies EstadoID, but the Cidade rows built by the query methods never set it, so
        /// there it stays 0.
        /// </summary>
        public int EstadoID { get; set; }
        /// <summary>
        /// Tipo da entidade
        /// </summary>
        public override eTipo Tipo { get { return eTipo.Cidade; } }
        #endregion
        #region Métodos

        /// <summary>
        /// Returns the database's Cidades collection directly, whereas ListaTodos returns
        /// TodasCidades.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase)
        {
            return virtualDatabase.Cidades;
        }

        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
        {
            return virtualDatabase.TodasCidades;
        }

        
        /// <summary>
        /// Chains three joins and returns one row per item, pairing the item with a new Cidade that
        /// holds its city's ID and Nome. LINQ defers the query, so Task.Run only builds it and the
        /// joins run when the caller enumerates. For example, an item with VendaID 5, sale 5 with
        /// ClienteID 9 and customer 9 with CidadeID 2 give a row whose Entidade has ID 2.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
        {
            return await Task.Run(() =>
            {
                return from a in (from a in (from a in (from vendasProdutos in apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto
                                                        join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on
                                                        new
                                                        {
                                                            // Single-property anonymous keys compare by value,
                                                            // so this matches VendaID with ID as a plain integer
                                                            // comparison would.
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
                                             join clientes in (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes)
                                             on new
                                             {
                                                 // The customer join filters too: with
                                                 // apenasFiltrados true, a sale whose customer is not
                                                 // in Clientes is dropped even when its city is in
                                                 // Cidades.
                                                 ClienteID = a.vendas.ClienteID
                                             }
                                             equals
                                             new
                                             {
                                                 ClienteID = clientes.ID
                                             }
                                             select new
                                             {
                                                 a.vendasProdutos,
                                                 a.vendas,
                                                 clientes
                                             })
                                  join cidades in (apenasFiltrados ? virtualDatabase.Cidades : virtualDatabase.TodasCidades)
                                  on new
                                  {
                                      // A customer whose CidadeID matches no city in the chosen
                                      // set removes every item of that customer's sales from the
                                      // result.
                                      CidadeID = a.clientes.CidadeID
                                  }
                                  equals
                                  new
                                  {
                                      CidadeID = cidades.ID
                                  }
                                  select new
                                  {
                                      a.vendasProdutos,
                                      a.vendas,
                                      a.clientes,
                                      cidades
                                  })
                       select new EntidadeVendaProduto{
                           // Only ID and Nome are set on this Cidade; Visivel,
                           // VisivelForaDoPeriodo and EstadoID are not copied.
                           Entidade = new Cidade{
                               ID = a.cidades.ID,
                               Nome = a.cidades.Nome
                           },
                           VendaProduto = a.vendasProdutos
                       };

            });
        }

        /// <summary>
        /// Uses the same three joins as above, then filters on the sale's Emissao after the city
        /// join. Both bounds are inclusive: when inicio equals fim, only that single day is kept,
        /// and when inicio is later than fim, nothing is returned.
        /// </summary>
        public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
        {
            return await Task.Run(() =>
            {
                return from a in (from a in (from a in (from vendasProdutos in apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto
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
                                             join clientes in (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes)
                                             on new
                                             {
                                                 ClienteID = a.vendas.ClienteID
                                             }
                                             equals
                                             new
                                             {
                                                 ClienteID = clientes.ID
                                             }
                                             select new
                                             {
                                                 a.vendasProdutos,
                                                 a.vendas,
                                                 clientes
                                             })
                                  join cidades in (apenasFiltrados ? virtualDatabase.Cidades : virtualDatabase.TodasCidades)
                                  on new
                                  {
                                      CidadeID = a.clientes.CidadeID
                                  }
                                  equals
                                  new
                                  {
                                      // The date filter comes after all joins, so each row's sale
                                      // has already passed the customer and city matches when
                                      // Emissao is tested.
                                      CidadeID = cidades.ID
                                  }
                                  where a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim
                                  select new
                                  {
                                      a.vendasProdutos,
                                      a.vendas,
                                      a.clientes,
                                      cidades
                                  })
                       select new EntidadeVendaProduto
                       {
                           Entidade = new Cidade
                           {
                               ID = a.cidades.ID,
                               Nome = a.cidades.Nome
                           },
                           VendaProduto = a.vendasProdutos
                       };
            });
        }

        /// <summary>
        /// Retorna os Vendas Produtos de acordo com as Cidades.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
        {
            // Starts from the cities, joins the chosen customer set by CidadeID and then the
            // caller's sales by ClienteID. Only cities and customers follow apenasFiltrados, while
            // sales and items come from the lists. Each matching item gives one row.
            return
                from a in (from cidade in (apenasFiltrados ? virtualDatabase.Cidades : virtualDatabase.TodasCidades)
                           join cliente in (apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes) on cidade.ID equals cliente.CidadeID
                           join venda in vendas on cliente.ID equals venda.ClienteID
                           select new { cidade, cliente, venda })
                join vendaProduto in vendasProdutos on a.venda.ID equals vendaProduto.VendaID
                select
                new EntidadeVendaProduto
                {
                    Entidade = new Cidade
                    {
                        ID = a.cidade.ID,
                        Nome = a.cidade.Nome
                    },
                    VendaProduto = vendaProduto
                };
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        {
            return (from a in

                        (from a in

                             (from b in vendasProduto
                              join c in virtualDatabase.TodasVendas on b.VendaID equals c.ID
                              select new { vp = b, v = c })

                         join d in virtualDatabase.TodosClientes on a.v.ClienteID equals d.ID
                         select new { a = a, c = d })
                    join e in virtualDatabase.TodasCidades on a.c.CidadeID equals e.ID
                    select e).Distinct();
        }

        /// <summary>
        /// Copies ID, Nome, Visivel, VisivelForaDoPeriodo and EstadoID, so the clone keeps the
        /// state reference that the query rows lack.
        /// </summary>
        public override Entidade Clone()
        {
            return new Cidade
            {
                ID = ID,
                Nome = Nome,
                Visivel = Visivel,
                VisivelForaDoPeriodo = VisivelForaDoPeriodo,
                EstadoID = EstadoID
            };
        }

        public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
        {
            return (from venda in vendas
                    join cliente in (virtualDatabase.TodosClientes) on venda.ClienteID equals cliente.ID
                    join cidade in (virtualDatabase.TodasCidades) on cliente.CidadeID equals cidade.ID
                    select cidade).Distinct();
        }
        #endregion
    }

    /// <summary>
    /// Estrutura auxiliar para dados de Localização
    /// </summary>
    public struct LocalizacaoGoogleMaps
    {
        /// <summary>
        /// Because the type is a struct, assigning it copies all four properties, so setting
        /// RuaLocalizada on a copy leaves the original unchanged.
        /// </summary>
        public string RuaLocalizada { get; set; }

        public string NumeroLocalizado { get; set; }

        public string CEPLocalizado { get; set; }

        /// <summary>
        /// In a default value of the struct, CidadeLocalizadaID is 0 and the three string
        /// properties are null.
        /// </summary>
        public int CidadeLocalizadaID { get; set; }
    }
}
