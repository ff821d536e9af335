/*
 * Wizard-step contract that reports its eEtapa and raises events to move forward or back.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public interface IEtapaNovaMeta
    {
        eEtapa Etapa { get; }

        event EventHandler ProximaEtapaInvocada;
        event EventHandler EtapaAnteriorInvocada;
    }

}
