/*
 * Bundles the inputs for one day's top-products block: the database, that day's product sale lines
 * and the date, all required and fixed once built.
 */
using System;
using System.Collections.Generic;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.MaioresProdutos
{
    public class MaioresProdutosOptions
    {
        // Sector Database
        public required Database Database { get; init; }
        // Sector Vendas
        public required List<VendaProduto> VendasProdutosDia { get; init; }
        /// <summary>
        /// Set independently of the sales list, with no check that the two agree.
        /// </summary>
        public required DateOnly Data { get; init; }
    }
}
