/*
 * Carries a database, sales lists, an integer array, a flag and a client name as init-only
 * properties, which can be set only in an object initializer.
 */
using System.Collections.Generic;
using ValraRen.VirtualDatabase.DataModel;

namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.NovosProdutos
{
    public class NovosProdutosParams
    {
        public Database VirtualDatabase { get; init; }
        public List<Venda> VendasEstado { get; init; }
        public List<VendaProduto> VendasProdutosEstado { get; init; }
        public int[] ProdutosComprados { get; init; }
        public bool ExibirAdquiridos { get; init; }
        /// <summary>
        /// Unlike the other reference properties, this one is empty instead of null when the
        /// initializer leaves it out.
        /// </summary>
        public string NomeCliente { get; init; } = "";
    }
}
