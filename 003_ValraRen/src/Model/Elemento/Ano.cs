/*
 * Describes the year as a selectable date element: fixed display metadata, a count of the calendar
 * years a date range spans, and a help sentence for that count. The count uses only the year parts
 * and includes both ends. The range can come from the virtual database's selected dates, from
 * dates passed in directly, or from the earliest and latest sale emission. Every per-entity,
 * per-client, per-product and per-period query returns null, and both average help texts are
 * empty, so the total and its help sentence are the only data this element produces.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento
{
    public class Ano : IElemento, IElementoFiltro
    {
        public string NomeSingular => "Ano";

        public string NomePlural => "Anos";

        /// <summary>
        /// The abbreviation is the plural name itself, not a shorter form.
        /// </summary>
        public string Sigla => NomePlural;

        /// <summary>
        /// The resource is looked up and cast on each read. If the key is absent, WPF's
        /// FindResource throws, and the cast fails if the resource is not an ImageSource.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeAno");

        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeAno");

        public bool PermiteHistorico => false;

        public bool PermiteFiltroDados => false;

        /// <summary>
        /// Null here means this element carries no eTipo value.
        /// </summary>
        public eTipo? TipoBanco => null;

        public eTipoSelecao TipoElemento => eTipoSelecao.Ano;

        /// <summary>
        /// N0 rounds to a whole number with group separators in the current culture; for example,
        /// 1234.6 shows as "1,235" under en-US.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => $"{valor:N0}";

        /// <summary>
        /// N2 keeps two decimals, so 2.5 shows as "2.50".
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => $"{valor:N2}";

        public Type Type => typeof(Ano);

        public bool RankingInvertido => false;

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Texto;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Data;

        public bool PossuiAcesso => true;

        public string Descricao => "Período de um ano";


        /// <summary>
        /// Assigned once in the constructor and read only by the parameterless GetTotal, which
        /// takes its selected dates from it.
        /// </summary>
        private readonly Database _virtualDatabase;

        /// <summary>
        /// Stores the reference as given, with no null check; a null here only fails later, when
        /// the parameterless GetTotal runs.
        /// </summary>
        public Ano(Database virtualDatabase) =>
            (_virtualDatabase) =
            (virtualDatabase);

        /// <summary>
        /// Months and days are ignored, so 2023-12-31 to 2024-01-01 counts 2 years and any two
        /// dates in the same year count 1. If the final year is before the initial one, the result
        /// is zero or negative.
        /// </summary>
        public double GetTotal() =>
            _virtualDatabase.DataFinalSelecionada.Year -
            _virtualDatabase.DataInicialSelecionada.Year + 1;

        /// <summary>
        /// todasAsVendas does not affect the count; this overload gives the same result as the
        /// two-date overload.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
            dataFinal.Year - dataInicial.Year + 1;

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) =>
            dataFinal.Year - dataInicial.Year + 1;

        /// <summary>
        /// Takes the years of the earliest and latest Emissao; for example, 2019 and 2022 give 4.
        /// vendasProdutos is not read, and vendas must contain at least one sale for Max and Min to
        /// have a date to return.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) =>
            vendas.Max(x => x.Emissao).Year - vendas.Min(x => x.Emissao).Year + 1;

        /// <summary>
        /// This and all the following entity, client, product and period queries return null
        /// instead of an empty collection, so callers must check for null before enumerating.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade() => null;

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas) => null;

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => null;

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => null;

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() => null;

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) => null;

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => null;

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => null;

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options) => null;

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() => null;

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) => null;

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => null;

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => null;

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => null;

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) => null;

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => null;

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => null;

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() => null;

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) => null;

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal) => null;

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => null;

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() => null;

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) => null;

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) => null;

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => null;

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) => null;

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) => null;

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) => null;

        /// <summary>
        /// The singular is used only when total is exactly 1. Total 1 gives "Há 1 ano no período.",
        /// while 0 or 3 take the plural, as in "Há 3 anos no período."; ToLower follows the current
        /// culture.
        /// </summary>
        public string GetAjudaTotal(double total) =>
            $"Há {FormatoTotal(total)} {(total != 1 ? NomePlural : NomeSingular).ToLower()} no período.";

        /// <summary>
        /// Returns an empty string, as does the per-client variant below, so there is no average
        /// help text for years.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => "";

        public string GetAjudaMediaPorCliente(double total) => "";

        // No entity breakdown for a period element (as in Trimestre).
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas) => throw new NotSupportedException();
    }
}
