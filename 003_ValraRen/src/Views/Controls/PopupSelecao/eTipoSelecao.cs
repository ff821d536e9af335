/*
 * Sixty-seven selection kinds, grouped by comment into period, value, customer, sale, product,
 * averages and largest sections. Every member has an explicit number, and together they use each
 * integer from 0 to 66 exactly once, but the declaration order does not follow those numbers. Each
 * member also carries an EnumOrder argument, a second number that also covers 0 to 66 once and is
 * independent of the value.
 */
using Cyreren.Helpers.Attributes;

namespace ValraRen.Views.Controls.PopupSelecao
{
    /// <summary>
    /// Casts, integer switches and anything holding the raw number see the explicit values, so
    /// renumbering a member changes what existing integers map to. A new member needs a value and
    /// an EnumOrder argument not yet used, and 67 is the next free number for each.
    /// </summary>
    public enum eTipoSelecao
    {

        //PERÍODO
        [EnumOrder(0)]
        Dia = 0,
        /// <summary>
        /// Here the two numbers diverge: Semana is declared second and has EnumOrder 1, but its
        /// value is 60, while Mes has value 1.
        /// </summary>
        [EnumOrder(1)]
        Semana = 60,
        [EnumOrder(2)]
        Mes = 1,
        [EnumOrder(3)]
        Bimestre = 63,
        [EnumOrder(4)]
        Trimestre = 2,
        [EnumOrder(5)]
        Semestre = 3,
        [EnumOrder(6)]
        Ano = 4,

        //VALOR E RENTABILIDADE
        [EnumOrder(7)]
        Valor = 37,
        [EnumOrder(8)]
        Rentabilidade = 38,
        [EnumOrder(9)]
        ValorAdicional1 = 39,
        [EnumOrder(10)]
        ValorAdicional2 = 40,
        [EnumOrder(11)]
        ValorAdicional3 = 41,
        [EnumOrder(12)]
        ValorAdicional4 = 42,
        [EnumOrder(13)]
        ValorAdicional5 = 43,
        [EnumOrder(14)]
        Quantidade = 44,
        [EnumOrder(15)]
        Quilos = 45,
        [EnumOrder(16)]
        Litros = 46,
        [EnumOrder(17)]
        Metros = 47,

        //CLIENTE
        [EnumOrder(18)]
        Cliente = 5,
        [EnumOrder(19)]
        ClienteFiliaisAgrupadas = 48,
        [EnumOrder(20)]
        Cidade = 6,
        [EnumOrder(21)]
        Estado = 7,
        [EnumOrder(22)]
        ClienteCampo1 = 8,
        [EnumOrder(23)]
        ClienteCampo2 = 9,
        [EnumOrder(24)]
        ClienteCampo3 = 10,
        [EnumOrder(25)]
        ClienteCampo4 = 11,
        [EnumOrder(26)]
        ClienteCampo5 = 12,

        //VENDA
        [EnumOrder(27)]
        Pedido = 13,
        [EnumOrder(28)]
        ItemDePedido = 14,
        [EnumOrder(29)]
        Filial = 15,
        [EnumOrder(30)]
        Regiao = 16,
        [EnumOrder(31)]
        Gerente = 17,
        [EnumOrder(32)]
        Representante = 18,
        [EnumOrder(33)]
        Canal = 19,
        [EnumOrder(34)]
        Segmento = 20,
        [EnumOrder(35)]
        Coringa = 21,
        [EnumOrder(36)]
        VendaCampo1 = 22,
        [EnumOrder(37)]
        VendaCampo2 = 23,
        [EnumOrder(38)]
        VendaCampo3 = 24,
        [EnumOrder(39)]
        VendaCampo4 = 25,
        [EnumOrder(40)]
        VendaCampo5 = 26,
        /// <summary>
        /// Declared in the sales group, but its EnumOrder of 66 is the highest, above the 65 of
        /// PedidosPorCliente, so any ordering by that argument puts it last rather than beside
        /// VendaCampo5.
        /// </summary>
        [EnumOrder(66)]
        TipoOperacao = 66,

        //PRODUTO
        [EnumOrder(41)]
        Produto = 27,
        [EnumOrder(42)]
        Marca = 28,
        [EnumOrder(43)]
        Linha = 29,
        [EnumOrder(44)]
        Grupo = 30,
        [EnumOrder(45)]
        Subgrupo = 31,
        [EnumOrder(46)]
        ProdutoCampo1 = 32,
        [EnumOrder(47)]
        ProdutoCampo2 = 33,
        [EnumOrder(48)]
        ProdutoCampo3 = 34,
        [EnumOrder(49)]
        ProdutoCampo4 = 35,
        [EnumOrder(50)]
        ProdutoCampo5 = 36,

        //MÉDIAS
        [EnumOrder(51)]
        Margem = 49,
        [EnumOrder(52)]
        TicketMedio = 50,
        [EnumOrder(53)]
        PrecoMedioProduto = 51,
        [EnumOrder(54)]
        QuantidadeMediaPorPedido = 52,
        [EnumOrder(55)]
        SKUsPorPedido = 53,
        [EnumOrder(56)]
        FrequenciaCompraClienteDia = 54,
        [EnumOrder(57)]
        TempoDeVidaCliente = 59,
        /// <summary>
        /// By value LTV (58) comes before TempoDeVidaCliente (59), yet by EnumOrder
        /// TempoDeVidaCliente (57) comes first.
        /// </summary>
        [EnumOrder(58)]
        LTV = 58,
        [EnumOrder(59)]
        RentabilidadePorCliente = 64,
        [EnumOrder(60)]
        ValorMensalPorCliente = 62,

        //MAIORES
        [EnumOrder(61)]
        ValorMedioDiaSemana = 55,
        [EnumOrder(62)]
        ValorMedioMes = 56,
        [EnumOrder(63)]
        PedidosPorDiaDaSemana = 57,
        [EnumOrder(64)]
        PedidosPorMes = 65,
        [EnumOrder(65)]
        PedidosPorCliente = 61,
    }
}
