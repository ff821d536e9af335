/*
 * Parameters for the order details view; required forces callers to set both the order ID and
 * Database.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Vendas.Pedidos.DetalhesPedido {
    public class DetalhesPedidoParams {
        public required int PedidoID { get; init; }
        public required Database Database { get; init; }
    }
}
