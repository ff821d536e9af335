/*
 * Pairs one client with two sales, all set only during initialization.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace Views.Modulos.AberturasEPerdas.TotalAberturas
{
    public class ClientePrimeiraUltimaVenda
    {
        public Cliente Cliente { get; init; }
        public Venda PrimeiraVenda { get; init; }
        public Venda UltimaVenda { get; init; }
    }
}
