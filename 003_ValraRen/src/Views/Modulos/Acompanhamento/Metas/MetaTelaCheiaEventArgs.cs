using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas;

/// <summary>A goal card asks to be shown full screen.</summary>
public class MetaTelaCheiaEventArgs : EventArgs
{
    public MetaAndamento MetaAndamento { get; }
    public MetaTelaCheiaEventArgs(MetaAndamento metaAndamento) => MetaAndamento = metaAndamento;
}
