/*
 * Four search categories, with Periodo as the default 0 and Produto as 3.
 */
namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas
{
    public enum eCategoriaPesquisa
    {
        Periodo,
        Cliente,
        Pedido,
        Produto
    }
}
