namespace Cyreren.Services.Model;

/// <summary>
/// Report dimensions and measures. The values 1–42 are X_TIPOS.ID (Tipo.RetornaTipos casts the ID
/// to this enum), so they must not change. The other names of one meaning are aliases of the same
/// value, so filters built from Tipo.TipoColuna match under any of them. Values from 50 up have no
/// X_TIPOS row.
/// </summary>
public enum eTipo
{
    /// <summary>No type chosen.</summary>
    Nenhum = 0,

    Filial = 1,

    Estado = 2,
    Estados = Estado,
    RegiaoMicroEstado = Estado,

    Cidade = 3,
    Municipio = Cidade,
    RegiaoMicro = Cidade,

    Regiao = 4,

    Gerente = 5,

    Representante = 6,

    Canal = 7,

    Segmento = 8,
    MixDeProdutos = Segmento,

    Marca = 9,
    MarcaProduto = Marca,

    Linha = 10,
    LINHA = Linha,
    LinhaProduto = Linha,

    Grupo = 11,
    GrupoProduto = Grupo,
    CaracteristicaProduto = Grupo,

    Subgrupo = 12,
    SubgrupoProduto = Subgrupo,
    Subgrupos = Subgrupo,

    Produto = 13,
    Referencia = Produto,

    Cliente = 14,

    Coringa = 15,
    RegionalCoringa = Coringa,

    /// <summary>The sale (order); X_TIPOS row 16 "Pedido", table Venda.</summary>
    NF = 16,
    Venda = NF,
    Pedido = NF,
    Pedidos = NF,
    CNPJ = NF,
    NumeroNota = NF,
    SelecionarVendaPorIDDeVenda = NF,

    /// <summary>The sale line (VendaProduto.ID).</summary>
    VendaProduto = 17,
    ItemDePedido = VendaProduto,
    NumeroNotaItem = VendaProduto,
    CNPJClienteFaturamento = VendaProduto,
    FornecedorDonoItens = VendaProduto,

    /// <summary>Client network: clients sharing Cliente.CnpjInicio.</summary>
    ClienteFilial = 18,
    ClienteFiliaisAgrupadas = ClienteFilial,
    CNPJCliente = ClienteFilial,
    ClienteIni13 = ClienteFilial,
    CnpjAbertura = ClienteFilial,

    Quantidade = 19,

    Quilos = 20,
    QuilosTotal = Quilos,

    Litros = 21,

    Metros = 22,

    Valor1 = 23,
    ValorAdicional1 = Valor1,
    ValueTotal1 = Valor1,
    VENDA_PRODUTO = Valor1,

    Valor2 = 24,
    ValorAdicional2 = Valor2,
    ValueTotal2 = Valor2,

    Valor3 = 25,
    ValorAdicional3 = Valor3,
    ValueTotal3 = Valor3,

    Valor4 = 26,
    ValorAdicional4 = Valor4,
    ValueTotal4 = Valor4,

    Valor5 = 27,
    ValorAdicional5 = Valor5,
    ValueTotal5 = Valor5,

    VendaCampo1 = 28,
    Campo1 = VendaCampo1,
    Campo1Venda = VendaCampo1,
    CampoVenda1 = VendaCampo1,
    PedidoAdicional1 = VendaCampo1,
    eCampoPedido1 = VendaCampo1,

    VendaCampo2 = 29,
    Campo2 = VendaCampo2,
    Campo2Venda = VendaCampo2,
    CampoVenda2 = VendaCampo2,
    PedidoAdicional2 = VendaCampo2,
    eCampoPedido2 = VendaCampo2,

    VendaCampo3 = 30,
    Campo3 = VendaCampo3,
    Campo3Venda = VendaCampo3,
    CampoVenda3 = VendaCampo3,
    PedidoAdicional3 = VendaCampo3,
    eCampoPedido3 = VendaCampo3,

    VendaCampo4 = 31,
    Campo4 = VendaCampo4,
    Campo4Venda = VendaCampo4,
    CampoVenda4 = VendaCampo4,
    PedidoAdicional4 = VendaCampo4,
    eCampoPedido4 = VendaCampo4,

    VendaCampo5 = 32,
    Campo5 = VendaCampo5,
    Campo5Venda = VendaCampo5,
    CampoVenda5 = VendaCampo5,
    PedidoAdicional5 = VendaCampo5,
    eCampoPedido5 = VendaCampo5,

    ProdutoCampo1 = 33,
    Campo1Produto = ProdutoCampo1,
    CampoItens1 = ProdutoCampo1,
    eCampoProduto1 = ProdutoCampo1,

    ProdutoCampo2 = 34,
    Campo2Produto = ProdutoCampo2,
    CampoItens2 = ProdutoCampo2,
    eCampoProduto2 = ProdutoCampo2,

    ProdutoCampo3 = 35,
    Campo3Produto = ProdutoCampo3,
    CampoItens3 = ProdutoCampo3,
    eCampoProduto3 = ProdutoCampo3,

    ProdutoCampo4 = 36,
    Campo4Produto = ProdutoCampo4,
    CampoItens4 = ProdutoCampo4,
    eCampoProduto4 = ProdutoCampo4,

    ProdutoCampo5 = 37,
    Campo5Produto = ProdutoCampo5,
    CampoItens5 = ProdutoCampo5,
    eCampoProduto5 = ProdutoCampo5,

    ClienteCampo1 = 38,
    Campo1Cliente = ClienteCampo1,
    CampoDocumento1 = ClienteCampo1,
    Cliente_Campo1 = ClienteCampo1,
    eCampoCliente1 = ClienteCampo1,

    ClienteCampo2 = 39,
    Campo2Cliente = ClienteCampo2,
    CampoDocumento2 = ClienteCampo2,
    Cliente_Campos2 = ClienteCampo2,
    eCampoCliente2 = ClienteCampo2,

    ClienteCampo3 = 40,
    Campo3Cliente = ClienteCampo3,
    CampoDocumento3 = ClienteCampo3,
    eCampoCliente3 = ClienteCampo3,

    ClienteCampo4 = 41,
    Campo4Cliente = ClienteCampo4,
    CampoDocumento4 = ClienteCampo4,
    Cliente_Campo_4 = ClienteCampo4,
    eCampoCliente4 = ClienteCampo4,

    ClienteCampo5 = 42,
    Campo5Cliente = ClienteCampo5,
    CampoDocumento5 = ClienteCampo5,
    eCampoCliente5 = ClienteCampo5,

    /// <summary>Sale or return, built in memory (not an X_TIPOS row; 43/44 are taken elsewhere).</summary>
    TipoOperacao = 50,
    TiposOperacao = TipoOperacao,

    // Types with no table: they never match a Tipo read from X_TIPOS.
    MaisComprados = 51,
    Vendedor = 52,
    Fornecedor = 53,
    Feitos = 54,
    MesAno = 55,
    VendedorContato = 56,

    // Named by 003's activity modules and maps for the customers a report is narrowed to.
    ClientePositivacao = Cliente,
    AtividadeCliente = Cliente,
    Favorito = Cliente,
}
