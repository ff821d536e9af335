/*
 * Describes the semester as a date-period element: fixed display metadata (names, WPF icon and
 * brush resources, number formats) plus counts of semesters over a date range. Every GetTotal
 * overload ends in Cyreren.Helpers.Datas.Semestre.GetSemestres. The range comes from the
 * database's current selection, from explicit dates, or from the earliest and latest sale emission
 * dates. The per-entity, per-period and query methods have nothing to group by, so they return
 * null or throw NotSupportedException. GetAjudaTotal builds the only non-empty help text.
 */
using Cyreren.Helpers.Datas;
using System.Windows.Media;
using System.Windows;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Implements both IElemento and IElementoFiltro, so it can appear as a listed element and be
/// passed where a filter element is expected.
/// </summary>
public class Semestre(Database virtualDatabase) : IElemento, IElementoFiltro
{
    /// <summary>
    /// Keeps the primary-constructor database so the parameterless GetTotal can read the selected
    /// dates when it is called, not when the object is built.
    /// </summary>
    private readonly Database _virtualDatabase = virtualDatabase;

    public string NomeSingular => "Semestre";
    public string NomePlural => "Semestres";
    /// <summary>
    /// FindResource runs on every read and throws if the application resources lack this key; the
    /// cast also fails if the resource is not an ImageSource.
    /// </summary>
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeSemestre");
    /// <summary>
    /// Same lookup rule as Icone: the key must resolve to a SolidColorBrush in the current
    /// application's resources.
    /// </summary>
    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeSemestre");
    public bool PermiteHistorico => false;
    public bool PermiteFiltroDados => false;
    /// <summary>
    /// Null means no database type is tied to this element, unlike elements backed by stored
    /// records.
    /// </summary>
    public eTipo? TipoBanco => null;
    public eTipoSelecao TipoElemento => eTipoSelecao.Semestre;
    /// <summary>
    /// N0 rounds to a whole number with the current culture's group separator, for example 1234.0
    /// gives "1,234" under an English culture.
    /// </summary>
    public Func<double, string> FormatoTotal => valor => string.Format("{0:N0}", valor);
    /// <summary>
    /// N2 keeps two decimals, so an average of 1.5 is shown as "1.50" under an English culture.
    /// </summary>
    public Func<double, string> FormatoMedia => valor => string.Format("{0:N2}", valor);
    public Type Type => typeof(Semestre);
    public bool RankingInvertido => false;
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Texto;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Data;
    public bool PossuiAcesso => true;
    public string Descricao => "Período de 6 meses";
    /// <summary>
    /// The short label reuses the plural name, giving "Semestres".
    /// </summary>
    public string Sigla => NomePlural;


    /// <summary>
    /// Counts over whatever range is selected in the database at call time, so the result changes
    /// when that selection changes.
    /// </summary>
    public double GetTotal()
    {
        return Cyreren.Helpers.Datas.Semestre.GetSemestres(_virtualDatabase.DataInicialSelecionada, _virtualDatabase.DataFinalSelecionada).Count();

    }
    /// <summary>
    /// Delegates to the three-argument overload with todasVendas false, which has no effect here.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);
    /// <summary>
    /// todasVendas is ignored; the count depends only on the two dates handed to GetSemestres.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
    {
        return Cyreren.Helpers.Datas.Semestre.GetSemestres(dataInicial, dataFinal).Count();
    }

    /// <summary>
    /// Takes the range from the earliest to the latest Emissao among the sales, so vendasProdutos
    /// plays no part in the result.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        var dataInicial = vendas.Min(x => x.Emissao);
        var dataFinal = vendas.Max(x => x.Emissao);

        return Cyreren.Helpers.Datas.Semestre.GetSemestres(dataInicial, dataFinal).Count();
    }

    /// <summary>
    /// Returns null rather than an empty dictionary, so callers must check for null before
    /// grouping.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>>? GetVendasProdutosPorEntidade()
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>>? GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<Venda>>? GetVendasPorEntidade()
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<Venda>>? GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<Venda>>? GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<Venda>>? GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>>? GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>>? GetClientesPorEntidade()
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>>? GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return null;
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>>? GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return null;
    }

    /// <summary>
    /// No totals per entity are produced for a period element; every overload of this method
    /// returns null.
    /// </summary>
    public Dictionary<Entidade, object>? GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return null;
    }

    public Dictionary<Entidade, object>? GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return null;
    }

    public Dictionary<Entidade, object>? GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return null;
    }

    public Dictionary<Entidade, object>? GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return null;
    }

    /// <summary>
    /// The query overloads taking dates or no arguments return null, while the overloads taking
    /// sale lists or a flag throw.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)>? GetQueryVendasProdutos()
    {
        return null;
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)>? GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
    {
        return null;
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)>? GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal,
        bool todasAsVendas)
    {
        return null;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)>? GetQueryClientes()
    {
        return null;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)>? GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
    {
        return null;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)>? GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return null;
    }

    /// <summary>
    /// No grouping by period is offered; each overload returns null whatever getPeriodo maps dates
    /// to.
    /// </summary>
    public Dictionary<Periodo, object>? GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        return null;
    }

    public Dictionary<Periodo, object>? GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        return null;
    }

    public Dictionary<Periodo, object>? GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return null;
    }

    public string GetAjudaTotal(double total)
    {
        // Only an exact total of 1 picks the singular. For example, 1 gives "Há 1 semestre no
        // período." and 3 gives "Há 3 semestres no período.", after lowercasing the name.
        var nome = total == 1 ? NomeSingular : NomePlural;
        nome = nome.ToLower();
        return $"Há {FormatoTotal(total)} {nome} no período.";
    }

    /// <summary>
    /// An empty string is returned for any input, so no average-per-period help is shown for this
    /// element.
    /// </summary>
    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        return "";
    }

    /// <summary>
    /// Likewise empty for the per-client average help.
    /// </summary>
    public string GetAjudaMediaPorCliente(double total) => "";

    // No entity breakdown for a period element (as in Trimestre).
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
    /// <summary>
    /// Unlike the null-returning overloads above, these members throw, so callers must avoid them
    /// for this element rather than test the result.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
    public IEnumerable<Entidade> GetEntidades(bool todasAsVendas) => throw new NotSupportedException();
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) => throw new NotSupportedException();
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) => throw new NotSupportedException();
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) => throw new NotSupportedException();
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
}
