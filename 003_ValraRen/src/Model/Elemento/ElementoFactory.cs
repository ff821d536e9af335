/*
 * Maps selection-type enum values to freshly built element objects, each constructed around the
 * same Database passed in. A filter-type overload first turns an eTipo into an eTipoSelecao, then
 * uses the switch-based filter factory. A second, wider factory also covers the measure and metric
 * types, and GetElementos runs it over every eTipoSelecao member to list all elements in display
 * order. No instance is cached or shared, so each call hands back new objects. Any enum member a
 * switch does not list throws.
 */
using System;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Stateless factory: every method depends only on its arguments, so it can be called from anywhere
/// without setup or call ordering.
/// </summary>
public static class ElementoFactory
{
    #region Public methods

    /// <summary>
    /// Entry point for callers that hold a column type rather than a selection type. It converts
    /// the type first and then uses the eTipoSelecao overload, so the supported set and the failure
    /// behaviour are the same as for that overload.
    /// </summary>
    public static IElementoFiltro GetElementoFiltro(eTipo tipoFiltro, Database database)
    {
        // The conversion belongs to the sales-totals analysis helpers, so the mapping from column
        // type to selection type is decided there, not in this factory.
        var tipoSelecao = Views.Modulos.Analise.TotaisDeVendas.SelecaoHelpers.GetTipoRelatorioFromTipoColuna(tipoFiltro);

        return GetElementoFiltro(tipoSelecao, database);
    }


    /// <summary>
    /// Builds a filterable element for a selection type, always as a new instance bound to the
    /// given database. Only the dimension-like types listed below are accepted. For example,
    /// eTipoSelecao.Mes returns new Mes(database), while eTipoSelecao.Valor reaches the default
    /// branch and throws, even though GetElemento accepts it.
    /// </summary>
    public static IElementoFiltro GetElementoFiltro(eTipoSelecao tipoSelecao, Database database)
    {
        // The case order has no effect on the result; each enum value maps to exactly one class.
        switch (tipoSelecao)
        {
            case eTipoSelecao.Ano:
                return new Ano(database);
            case eTipoSelecao.Bimestre:
                return new Bimestre(database);
            case eTipoSelecao.Canal:
                return new Canal(database);
            case eTipoSelecao.Cidade:
                return new Cidade(database);
            case eTipoSelecao.Cliente:
                return new Cliente(database);
            case eTipoSelecao.ClienteCampo1:
                return new ClienteCampo1(database);
            case eTipoSelecao.ClienteCampo2:
                return new ClienteCampo2(database);
            case eTipoSelecao.ClienteCampo3:
                return new ClienteCampo3(database);
            case eTipoSelecao.ClienteCampo4:
                return new ClienteCampo4(database);
            case eTipoSelecao.ClienteCampo5:
                return new ClienteCampo5(database);
            // The enum name and class name differ here: grouped-branch clients are built as
            // ClienteAgrupado.
            case eTipoSelecao.ClienteFiliaisAgrupadas:
                return new ClienteAgrupado(database);
            case eTipoSelecao.Coringa:
                return new Coringa(database);
            case eTipoSelecao.Dia:
                return new Dia(database);
            case eTipoSelecao.Estado:
                return new Estado(database);
            case eTipoSelecao.Filial:
                return new Filial(database);
            case eTipoSelecao.Gerente:
                return new Gerente(database);
            case eTipoSelecao.Grupo:
                return new Grupo(database);
            // Order items are represented by the PedidoItem class, not a class named after the
            // enum member.
            case eTipoSelecao.ItemDePedido:
                return new PedidoItem(database);
            case eTipoSelecao.Linha:
                return new Linha(database);
            case eTipoSelecao.Marca:
                return new Marca(database);
            case eTipoSelecao.Mes:
                return new Mes(database);
            case eTipoSelecao.Produto:
                return new Produto(database);
            case eTipoSelecao.ProdutoCampo1:
                return new ProdutoCampo1(database);
            case eTipoSelecao.ProdutoCampo2:
                return new ProdutoCampo2(database);
            case eTipoSelecao.ProdutoCampo3:
                return new ProdutoCampo3(database);
            case eTipoSelecao.ProdutoCampo4:
                return new ProdutoCampo4(database);
            case eTipoSelecao.ProdutoCampo5:
                return new ProdutoCampo5(database);
            case eTipoSelecao.Regiao:
                return new Regiao(database);
            case eTipoSelecao.Representante:
                return new Representante(database);
            case eTipoSelecao.Semana:
                return new Semana(database);
            case eTipoSelecao.Segmento:
                return new Segmento(database);
            case eTipoSelecao.Subgrupo:
                return new Subgrupo(database);
            case eTipoSelecao.Trimestre:
                return new Trimestre(database);
            case eTipoSelecao.Pedido:
                return new Pedido(database);
            case eTipoSelecao.Semestre:
                return new Semestre(database);
            case eTipoSelecao.VendaCampo1:
                return new VendaCampo1(database);
            case eTipoSelecao.VendaCampo2:
                return new VendaCampo2(database);
            case eTipoSelecao.VendaCampo3:
                return new VendaCampo3(database);
            case eTipoSelecao.VendaCampo4:
                return new VendaCampo4(database);
            case eTipoSelecao.VendaCampo5:
                return new VendaCampo5(database);
            case eTipoSelecao.TipoOperacao:
                return new TipoOperacao(database);
            // A general Exception is thrown, not ArgumentException or a custom type, so callers
            // that catch only specific exception types will not intercept an unsupported selection
            // type.
            default:
                throw new Exception("Tipo não suportado");
        }
    }


    /// <summary>
    /// Wider counterpart of GetElementoFiltro: it builds the same classes for every type that
    /// method accepts and also covers measures and derived metrics such as margins, averages and
    /// per-client values. Its result is typed only as IElemento. Adding a member to eTipoSelecao
    /// without a case here makes GetElementos throw.
    /// </summary>
    public static IElemento GetElemento(eTipoSelecao tipoSelecao, Database database)
    {
        switch (tipoSelecao)
        {
            case eTipoSelecao.Ano:
                return new Ano(database);
            case eTipoSelecao.Bimestre:
                return new Bimestre(database);
            case eTipoSelecao.Canal:
                return new Canal(database);
            case eTipoSelecao.Cidade:
                return new Cidade(database);
            case eTipoSelecao.Cliente:
                return new Cliente(database);
            case eTipoSelecao.ClienteCampo1:
                return new ClienteCampo1(database);
            case eTipoSelecao.ClienteCampo2:
                return new ClienteCampo2(database);
            case eTipoSelecao.ClienteCampo3:
                return new ClienteCampo3(database);
            case eTipoSelecao.ClienteCampo4:
                return new ClienteCampo4(database);
            case eTipoSelecao.ClienteCampo5:
                return new ClienteCampo5(database);
            case eTipoSelecao.ClienteFiliaisAgrupadas:
                return new ClienteAgrupado(database);
            // The client purchase-frequency-by-day type is built by ClientesCompramFrequenciaDias,
            // whose name does not mirror the enum member.
            case eTipoSelecao.FrequenciaCompraClienteDia:
                return new ClientesCompramFrequenciaDias(database);
            case eTipoSelecao.Coringa:
                return new Coringa(database);
            case eTipoSelecao.Dia:
                return new Dia(database);
            case eTipoSelecao.Estado:
                return new Estado(database);
            case eTipoSelecao.Filial:
                return new Filial(database);
            case eTipoSelecao.Gerente:
                return new Gerente(database);
            case eTipoSelecao.Grupo:
                return new Grupo(database);
            case eTipoSelecao.ItemDePedido:
                return new PedidoItem(database);
            case eTipoSelecao.Linha:
                return new Linha(database);
            // From here the switch mixes dimensions with unit-based measures such as litres,
            // metres and kilos, which the filter factory does not accept.
            case eTipoSelecao.Litros:
                return new Litros(database);
            case eTipoSelecao.LTV:
                return new LTV(database);
            case eTipoSelecao.Marca:
                return new Marca(database);
            case eTipoSelecao.Margem:
                return new Margem(database);
            case eTipoSelecao.Mes:
                return new Mes(database);
            case eTipoSelecao.Metros:
                return new Metros(database);
            case eTipoSelecao.PedidosPorDiaDaSemana:
                return new PedidosPorDiaDaSemana(database);
            case eTipoSelecao.PedidosPorMes:
                return new PedidosPorMes(database);
            case eTipoSelecao.PrecoMedioProduto:
                return new PrecoMedioProduto(database);
            case eTipoSelecao.Produto:
                return new Produto(database);
            case eTipoSelecao.ProdutoCampo1:
                return new ProdutoCampo1(database);
            case eTipoSelecao.ProdutoCampo2:
                return new ProdutoCampo2(database);
            case eTipoSelecao.ProdutoCampo3:
                return new ProdutoCampo3(database);
            case eTipoSelecao.ProdutoCampo4:
                return new ProdutoCampo4(database);
            case eTipoSelecao.ProdutoCampo5:
                return new ProdutoCampo5(database);
            case eTipoSelecao.Quantidade:
                return new Quantidade(database);
            case eTipoSelecao.Quilos:
                return new Quilos(database);
            case eTipoSelecao.Regiao:
                return new Regiao(database);
            case eTipoSelecao.Rentabilidade:
                return new Rentabilidade(database);
            case eTipoSelecao.Representante:
                return new Representante(database);
            case eTipoSelecao.RentabilidadePorCliente:
                return new RentabilidadePorCliente(database);
            case eTipoSelecao.Segmento:
                return new Segmento(database);
            case eTipoSelecao.Semana:
                return new Semana(database);
            case eTipoSelecao.Semestre:
                return new Semestre(database);
            case eTipoSelecao.SKUsPorPedido:
                return new SKUsPorPedido(database);
            case eTipoSelecao.Subgrupo:
                return new Subgrupo(database);
            case eTipoSelecao.Trimestre:
                return new Trimestre(database);
            case eTipoSelecao.Pedido:
                return new Pedido(database);
            case eTipoSelecao.PedidosPorCliente:
                return new PedidosPorCliente(database);
            // The average-quantity-per-order type maps to QuantidadeMediaPedido, a shortened class
            // name.
            case eTipoSelecao.QuantidadeMediaPorPedido:
                return new QuantidadeMediaPedido(database);
            case eTipoSelecao.TempoDeVidaCliente:
                return new TempoDeVidaCliente(database);
            case eTipoSelecao.TicketMedio:
                return new TicketMedio(database);
            case eTipoSelecao.Valor:
                return new Valor(database);
            // The five additional-value types map one-to-one onto Valor1 through Valor5 by their
            // trailing digit.
            case eTipoSelecao.ValorAdicional1:
                return new Valor1(database);
            case eTipoSelecao.ValorAdicional2:
                return new Valor2(database);
            case eTipoSelecao.ValorAdicional3:
                return new Valor3(database);
            case eTipoSelecao.ValorAdicional4:
                return new Valor4(database);
            case eTipoSelecao.ValorAdicional5:
                return new Valor5(database);
            case eTipoSelecao.ValorMedioDiaSemana:
                return new ValorMedioDiaSemana(database);
            case eTipoSelecao.ValorMedioMes:
                return new ValorMedioMes(database);
            case eTipoSelecao.VendaCampo1:
                return new VendaCampo1(database);
            case eTipoSelecao.VendaCampo2:
                return new VendaCampo2(database);
            case eTipoSelecao.VendaCampo3:
                return new VendaCampo3(database);
            case eTipoSelecao.VendaCampo4:
                return new VendaCampo4(database);
            case eTipoSelecao.VendaCampo5:
                return new VendaCampo5(database);
            case eTipoSelecao.ValorMensalPorCliente:
                return new ValorMensalPorCliente(database);
            case eTipoSelecao.TipoOperacao:
                return new TipoOperacao(database);
            // This branch is the only guard against enum members with no case. GetElementos feeds
            // every enum value through this switch, so any unlisted member surfaces as this
            // exception when that list is enumerated.
            default:
                throw new Exception("Tipo não suportado");
        }
    }


    /// <summary>
    /// Returns one new element for every eTipoSelecao member, sorted by the order its TipoElemento
    /// reports through GetOrder. The query is deferred, so elements are built only when the result
    /// is enumerated, and each enumeration builds a new set.
    /// </summary>
    public static IOrderedEnumerable<IElemento> GetElementos(Database? database)
    {
        // This check runs at call time, outside the deferred query, so a null database fails
        // immediately rather than at first enumeration. It also lets the nullable parameter be
        // passed on as non-null.
        ArgumentNullException.ThrowIfNull(database, nameof(database));

        // Enum.GetValues yields the members in ascending value order. OrderBy is a stable sort, so
        // elements whose TipoElemento report the same order value keep that enum order relative to
        // each other.
        return (from eTipoSelecao tipo in Enum.GetValues(typeof(eTipoSelecao)) select GetElemento(tipo, database)).OrderBy(tipo => tipo.TipoElemento.GetOrder());
    }

    #endregion Public methods
}
