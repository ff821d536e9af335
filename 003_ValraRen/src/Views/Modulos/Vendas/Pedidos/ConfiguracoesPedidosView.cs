/*
 * Module settings that identify an order by PedidoID, which init allows setting only during
 * construction or initialization.
 */
using ValraRen.Model;
using ValraRen.Views.Controls.Abas;

namespace ValraRen.Views.Modulos.Vendas.Pedidos {
    public class ConfiguracoesPedidosView : IConfiguracoesModulo {
        public int PedidoID { get; init; }

        public ConfiguracoesPedidosView(int pedidoID) {
            PedidoID = pedidoID;
        }
    }
}
