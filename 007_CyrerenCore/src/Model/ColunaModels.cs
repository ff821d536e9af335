/*
 * Holds the column kinds, record categories and genders. Column kinds start at 1 and count up in
 * declaration order. The trailing aliases reuse earlier numbers, so each alias equals its
 * original, and turning such a value into text may give either name.
 */
namespace Cyreren.Core.Model {
    public enum eTipoColuna {
        /// <summary>
        /// Each NaoPermiteRenomear attribute marks only the one member that follows it, here
        /// Filial, Estado and Cidade.
        /// </summary>
        [NaoPermiteRenomear]
        Filial = 1, [NaoPermiteRenomear]
        Estado = 2, [NaoPermiteRenomear]
        Cidade = 3, Regiao, Gerente, Representante, Canal, Segmento, Marca, Linha, Grupo, Subgrupo,
        [NaoPermiteRenomear]
        Produto, [NaoPermiteRenomear]
        Cliente, Coringa,
        [NaoPermiteRenomear]
        NF,
        [NaoPermiteRenomear]
        VendaProduto,
        [NaoPermiteRenomear]
        ClienteFilial,

        /// <summary>
        /// Values continue implicitly from Cidade = 3, so Quantidade is 19 and CnpjFim is 44.
        /// Inserting a member above shifts every later number.
        /// </summary>
        Quantidade, Quilos, Litros, Metros,

        Valor1, Valor2, Valor3, Valor4, Valor5, VendaCampo1, VendaCampo2, VendaCampo3, VendaCampo4, VendaCampo5,
        ProdutoCampo1, ProdutoCampo2, ProdutoCampo3, ProdutoCampo4, ProdutoCampo5,
        ClienteCampo1, ClienteCampo2, ClienteCampo3, ClienteCampo4, ClienteCampo5, CnpjInicio, CnpjFim,

        /// <summary>
        /// The names the Integrador gives the same columns (same numbers).
        /// </summary>
        UF = Estado, Pedido = NF, Venda = NF, CoringaPedido = Coringa, CNPJParcial = CnpjInicio, TextoCNPJ4 = CnpjFim,
        /// <summary>
        /// Only Valor1 gets an alias; Valor2 to Valor5 have none.
        /// </summary>
        ItemPedidoValorExtra1 = Valor1,
        CampoVenda1 = VendaCampo1, CampoVenda2 = VendaCampo2, CampoVenda3 = VendaCampo3, CampoVenda4 = VendaCampo4, CampoVenda5 = VendaCampo5,
        CampoTextoProduto1 = ProdutoCampo1, CampoTextoProduto2 = ProdutoCampo2, CampoTextoProduto3 = ProdutoCampo3, CampoTextoProduto4 = ProdutoCampo4, CampoTextoProduto5 = ProdutoCampo5,
        CampoTextoCliente1 = ClienteCampo1, CampoTextoCliente2 = ClienteCampo2, CampoTextoCliente3 = ClienteCampo3, CampoTextoCliente4 = ClienteCampo4, CampoTextoCliente5 = ClienteCampo5
    }
    public enum eCategoriaTipo { Pedido, ItemDoPedido, Produto, Cliente }
    public enum eGenero { Masculino, Feminino }
}
