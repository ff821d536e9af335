/*
 * Three goal views, with Completa as the default 0, then Compacta and Tabela.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public enum eVisualizacaoMeta
    {
        Completa,
        Compacta,
        Tabela
    }
}
