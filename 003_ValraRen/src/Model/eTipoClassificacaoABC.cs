/*
 * Eleven measures for ABC classification, from Faturamento (0) through Valor5 (10).
 */
namespace ValraRen.Model;

public enum eTipoClassificacaoABC
{
    Faturamento,
    Rentabilidade,
    Quantidade,
    Litros,
    Quilos,
    Metros,
    Valor1,
    Valor2,
    Valor3,
    Valor4,
    Valor5
}
