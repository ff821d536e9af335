/*
 * Numbers the six measures that EvolucaoItem carries as summed properties.
 */
namespace Cyreren.Analises.Model
{
    public enum eTipoValor
    {
        Valor = 1,
        Rentabilidade = 2,
        Quantidade = 3,
        Litros = 4,
        Quilos = 5,
        Metros = 6
    }
}
