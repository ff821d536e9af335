/*
 * Groups what a day's news block receives: the date, the database, that day's sales and product
 * lines, and three client lists, all required and init-only.
 */
using System;
using System.Collections.Generic;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Novidades
{
    public class NovidadesOptions
    {
        public required DateOnly Data { get; init; }
        // Sector Database
        public required Database Database { get; init; }
        // Sector Vendas
        public required List<Venda> VendasDia { get; init; }
        public required List<VendaProduto> VendasProdutosDia { get; init; }
        /// <summary>
        /// Init-only fixes which list is referenced, not its contents, so callers adding or
        /// removing clients later still change what this object shows.
        /// </summary>
        public required List<Cliente> ClientesNovos { get; init; }
        public required List<Cliente> ClientesRecuperados { get; init; }
        public required List<Cliente> ClientesInativos { get; init; }
    }
}
