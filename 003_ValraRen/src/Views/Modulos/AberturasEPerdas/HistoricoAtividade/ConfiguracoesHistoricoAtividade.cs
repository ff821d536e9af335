/*
 * Carries the activity history module's settings: the activity types to include and a display
 * mode, both set in the constructor and read-only afterwards.
 */
using ValraRen.Model;

namespace ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade
{
    public class ConfiguracoesHistoricoAtividade : IConfiguracoesModulo
    {
        public eTipoAtividade[] TiposAtividade { get; private set; }

        public eVisualizacaoHistoricoAtividade Visualizacao { get; private set; }

        public ConfiguracoesHistoricoAtividade(eTipoAtividade[] tiposAtividade, eVisualizacaoHistoricoAtividade visualizacao)
        {
            // The array reference is kept as passed, so later changes to the caller's array show
            // through here.
            TiposAtividade = tiposAtividade;
            Visualizacao = visualizacao;
        }
    }
}
