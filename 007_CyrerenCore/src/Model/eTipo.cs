/*
 * Defines eTipo, a set of 42 named codes with explicit integer values 1 through 42 and no gaps.
 */
namespace Cyreren.Core.Model
{
    public enum eTipo
    {
        /// <summary>
        /// Numbering starts at 1, so default(eTipo), which is 0, matches no member and can mark an
        /// unset value.
        /// </summary>
        Filial = 1,
        Estado = 2,
        Cidade = 3,
        Regiao = 4,
        Gerente = 5,
        Representante = 6,
        Canal = 7,
        Segmento = 8,
        Marca = 9,
        Linha = 10,
        Grupo = 11,
        Subgrupo = 12,
        Produto = 13,
        Cliente = 14,
        Coringa = 15,
        NF = 16,
        VendaProduto = 17,
        ClienteFilial = 18,
        Quantidade = 19,
        Quilos = 20,
        Litros = 21,
        Metros = 22,
        Valor1 = 23,
        Valor2 = 24,
        Valor3 = 25,
        Valor4 = 26,
        Valor5 = 27,
        /// <summary>
        /// Members 28 to 42 form three runs of five numbered slots each: VendaCampo, ProdutoCampo
        /// and ClienteCampo.
        /// </summary>
        VendaCampo1 = 28,
        VendaCampo2 = 29,
        VendaCampo3 = 30,
        VendaCampo4 = 31,
        VendaCampo5 = 32,
        ProdutoCampo1 = 33,
        ProdutoCampo2 = 34,
        ProdutoCampo3 = 35,
        ProdutoCampo4 = 36,
        ProdutoCampo5 = 37,
        ClienteCampo1 = 38,
        ClienteCampo2 = 39,
        ClienteCampo3 = 40,
        ClienteCampo4 = 41,
        ClienteCampo5 = 42
    }
}
