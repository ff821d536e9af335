/*
 * Bundles the selected element, the virtual database and a total value; because all three are
 * required, an object initializer must set each of them.
 */
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.Totais
{
    public class TotaisParams
    {
        public required IElemento ElementoSelecionado { get; set; }
        public required Database VirtualDatabase { get; set; }
        public required double ValorTotal { get; set; }
    }
}
