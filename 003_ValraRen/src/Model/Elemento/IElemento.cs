/*
 * Sets out element categories and what every element and every filtering element must supply.
 * eCategoriaElemento mixes negative marker values, categories whose Description texts group
 * several members under one label, and further members with no text. IElemento gives display data
 * and totals over Venda and VendaProduto data: the display data covers names, abbreviation, icon,
 * colour, formatters and column total style, and the totals come overall, by date range, per
 * Entidade of a filtering element or per Periodo. IElementoFiltro groups Venda, VendaProduto and
 * Cliente rows under its own Entidade values, as dictionaries or as flat tuple sequences. Most
 * queries come in parallel overloads: no arguments, a todasAsVendas flag, a date range, a date
 * range plus the flag, or explicit Venda and VendaProduto collections.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento;
public enum eCategoriaElemento
{
    // No element reports these; the modules test for them. Their values keep the others' numbers.
    Indice = -3,
    Media = -2,
    Nenhuma = -1,
    /// <summary>
    /// Members after Nenhuma count up from 0 by position, so Data is 0, Valor is 12 and
    /// IndicadorPercentual is 26. Inserting or moving a member shifts every later value.
    /// Description texts repeat, so a text names a group rather than one member.
    /// </summary>
    [System.ComponentModel.Description("Período")]
    Data,
    [System.ComponentModel.Description("Produto")]
    Produto,
    [System.ComponentModel.Description("Produto")]
    CaracteristicaDeProduto,
    [System.ComponentModel.Description("Cliente")]
    Cliente,
    [System.ComponentModel.Description("Cliente")]
    CaracteristicaDeCliente,
    [System.ComponentModel.Description("Pedido")]
    Pedido,
    [System.ComponentModel.Description("Pedido")]
    ItemDePedido,
    [System.ComponentModel.Description("Pedido")]
    CaracteristicaDePedido,
    [System.ComponentModel.Description("KPI de Vendas")]
    KPIVendas,
    [System.ComponentModel.Description("KPI de Clientes")]
    KPIClientes,
    [System.ComponentModel.Description("KPI de Período")]
    KPIPeriodo,
    /// <summary>
    /// Quantidade and Valor share the text "Totais", while each KPI member above has its own text.
    /// </summary>
    [System.ComponentModel.Description("Totais")]
    Quantidade,
    [System.ComponentModel.Description("Totais")]
    Valor,
    // Categories the services test for; no element reports them.
    Qualidade,
    Marca,
    TempoDeVida,
    Tempo,
    Premiacao,
    Metas,
    TipoPessoa,
    Estado,
    // Percentage categories the module tables test for (their totals show "-", not 100%).
    Percentual,
    TaxaDePenetracao,
    DetalhamentoTaxaDePenetracao,
    PercentualTotal,
    MetaPercentual,
    IndicadorPercentual
}
public interface IElemento
{
    eTipoSelecao TipoElemento { get; }
    /// <summary>
    /// TipoBanco is nullable, so callers must handle an element that has no eTipo.
    /// </summary>
    eTipo? TipoBanco { get; }
    string NomeSingular { get; }
    string NomePlural { get; }
    string Sigla { get; }
    ImageSource? Icone { get; }
    SolidColorBrush Cor { get; }
    bool PermiteHistorico { get; }
    bool PermiteFiltroDados { get; }
    /// <summary>
    /// There are separate formatters for a total and for an average, and each turns a double into
    /// text.
    /// </summary>
    Func<double, string> FormatoTotal { get; }
    Func<double, string> FormatoMedia { get; }
    Type Type { get; }
    eEstiloTotalColuna EstiloTotalColuna { get; }
    bool RankingInvertido { get; }
    /// <summary>
    /// Each overload returns one double, and they differ only in the data they take: none, explicit
    /// lists, a date range, or a date range plus todasAsVendas.
    /// </summary>
    double GetTotal();
    double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos);
    double GetTotal(DateOnly dataInicial, DateOnly dataFinal);
    double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas);
    /// <summary>
    /// Results are keyed by the Entidade values of the filtering element passed in. The values are
    /// typed object, so callers cast each one to the type the element produces.
    /// </summary>
    Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento);
    Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas);
    Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal);
    Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas);
    Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos);
    /// <summary>
    /// The caller's getPeriodo turns each DateOnly into the Periodo used as the key. The values
    /// come back as object.
    /// </summary>
    Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo);
    Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal);
    Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos);
    eCategoriaElemento CategoriaElemento { get; }
    bool PossuiAcesso { get; }
    /// <summary>
    /// These help texts take an already computed total as input. The per-period variant also takes
    /// a period name.
    /// </summary>
    string GetAjudaTotal(double total);
    string GetAjudaMediaPorPeriodo(double total, string nomePeriodo);
    string GetAjudaMediaPorCliente(double total);
    string Descricao { get; }
}

/// <summary>
/// Adds grouping by this element's own Entidade values, repeating IElemento's overload pattern.
/// GetVendasPorEntidade also takes a ConsultaBancoOptions form.
/// </summary>
public interface IElementoFiltro : IElemento
{
    /// <summary>
    /// GetEntidades is the only query here that has just the bool form and no parameterless form.
    /// </summary>
    IEnumerable<Entidade> GetEntidades(bool todasAsVendas);
    Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade();
    Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas);
    Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal);
    Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas);
    Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos);

    Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade();
    Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas);

    /// <summary>
    /// Calls to these two date-range overloads raise an obsolete warning at compile time. The
    /// collection and ConsultaBancoOptions overloads carry no such mark.
    /// </summary>
    [Obsolete]
    Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal);
    [Obsolete]
    Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas);
    Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos);
    Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options);

    Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade();
    Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas);
    Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal);
    Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas);
    Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos);


    /// <summary>
    /// These are flat tuple forms of the groupings above. Each VendaProduto or Cliente is paired
    /// with its Entidade instead of being collected under a dictionary key.
    /// </summary>
    IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos();
    IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas);
    IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal);
    IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas);
    IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos);

    IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes();
    IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas);
    IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal);
    IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas);
    IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos);
}
