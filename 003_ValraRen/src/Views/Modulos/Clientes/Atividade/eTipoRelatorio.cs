/*
 * Four report kinds, customer and city, each plain or grouped, numbered 0 to 3.
 */
namespace ValraRen.Views.Modulos.Clientes.Atividade
{
    public enum eTipoRelatorio
    {
        Cliente,
        ClienteAgrupadoAtividade,
        Cidade,
        CidadeAgrupadaAtividade
    }

}
