/*
 * Module configuration that carries only one representative ID, which is fixed once the object is
 * constructed.
 */
namespace ValraRen.Views.Modulos.Representantes.Representantes;

public class ConfiguracoesRepresentantesView : ValraRen.Model.IConfiguracoesModulo
{
    public int RepresentanteID { get; init; }

    public ConfiguracoesRepresentantesView(int representanteID)
    {
        RepresentanteID = representanteID;
    }
}
