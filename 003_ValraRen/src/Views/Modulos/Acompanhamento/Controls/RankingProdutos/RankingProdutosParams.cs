/*
 * Bundles a database instance and a list of product sale records into one parameter object, fixed
 * after construction.
 */
using System.Collections.Generic;
using ValraRen.VirtualDatabase.DataModel;

namespace Views.Modulos.Acompanhamento.Controls.RankingProdutos
{
    public class RankingProdutosParams
    {
        public Database VirtualDatabase { get; init; }
        public List<VendaProduto> VendasProdutos { get; init; }

        /// <summary>
        /// Arguments are stored without null checks, so nulls reach later readers.
        /// </summary>
        public RankingProdutosParams(
            Database virtualDatabase, 
            List<VendaProduto> vendasProdutos)
        {
            this.VirtualDatabase = virtualDatabase;
            this.VendasProdutos = vendasProdutos;
        }
    }
}
