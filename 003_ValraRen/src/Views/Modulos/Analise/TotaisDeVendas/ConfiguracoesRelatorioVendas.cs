/*
 * Holds the selection kind a sales-totals report was opened with; it is set once in the
 * constructor and cannot change afterwards.
 */
using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas
{
    public class ConfiguracoesRelatorioVendas : IConfiguracoesModulo
    {
        public eTipoSelecao TipoRelatorio { get; private set; }

        public ConfiguracoesRelatorioVendas(eTipoSelecao tipoRelatorio)
        {
            TipoRelatorio = tipoRelatorio;
        }

    }
}
