/*
 * Three data origins, with Local as the default 0, then Internet and Receita.
 */
namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato.DadosContato
{
    public enum eOrigemDadoContato
    {
        Local,
        Internet,
        Receita,
    }
}
