/*
 * Describes the month as a reportable element: fixed display metadata, an icon and a brush looked
 * up in the running WPF application's resources, number formats, and a help sentence built from
 * those names and formats. Each total is a count of the months that the date helper
 * Cyreren.Helpers.Datas.Mes.GetMeses yields for a Periodo. That Periodo comes from the database's
 * selected period, from two explicit dates, or from the earliest and latest sale emission dates.
 * The per-entity, per-client, per-query and per-period members return null, and the overloads
 * taking only todasAsVendas throw NotSupportedException.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class Mes : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Set once by the constructor and read only by the parameterless GetTotal, so an instance
        /// built with a null database fails with NullReferenceException only when that overload
        /// runs.
        /// </summary>
        private readonly Database _virtualDatabase = null;

        public string NomeSingular { get; } = "Mês";
        public string NomePlural { get; } = "Meses";
        /// <summary>
        /// FindResource throws when the "IconeMes" key is missing, and Application.Current must be
        /// a running WPF application. The null-forgiving operator only silences the compiler's null
        /// warning and does not check anything.
        /// </summary>
        public ImageSource Icone => (ImageSource)System.Windows.Application.Current.FindResource("IconeMes")!;
        /// <summary>
        /// A resource under "CorIconeMes" that is not a SolidColorBrush makes this cast throw
        /// InvalidCastException.
        /// </summary>
        public SolidColorBrush Cor => (SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeMes");
        public bool PermiteHistorico { get; } = false;
        public bool PermiteFiltroDados { get; } = false;
        public eTipo? TipoBanco { get; } = null;
        public Views.Controls.PopupSelecao.eTipoSelecao TipoElemento { get; } = Views.Controls.PopupSelecao.eTipoSelecao.Mes;
        /// <summary>
        /// The N0 format rounds to a whole number and adds the current culture's group separator,
        /// so 1234 becomes "1,234" under en-US or "1.234" under pt-BR.
        /// </summary>
        public Func<double, string> FormatoTotal { get; } = (double valor) => string.Format("{0:N0}", valor);
        /// <summary>
        /// The N2 format keeps two decimals, so an average of 2.5 is shown as "2.50" or "2,50"
        /// depending on culture.
        /// </summary>
        public Func<double, string> FormatoMedia { get; } = (double valor) => string.Format("{0:N2}", valor);
        /// <summary>
        /// Type names the helper Mes from Cyreren.Helpers.Datas, not this class, and both share
        /// one simple name, so references inside this file are fully qualified.
        /// </summary>
        public Type Type { get; } = typeof(Cyreren.Helpers.Datas.Mes);
        public bool RankingInvertido { get; } = false;
        public eEstiloTotalColuna EstiloTotalColuna { get; } = eEstiloTotalColuna.Texto;
        public bool PossuiAcesso { get; } = true;
        public eCategoriaElemento CategoriaElemento { get; } = eCategoriaElemento.Data;
        public string Descricao { get; } = "Período de um mês";
        /// <summary>
        /// The short label is the plural name, so it reads "Meses".
        /// </summary>
        public string Sigla => NomePlural;

        public Mes(Database virtualDatabase)
        {
            this._virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Counts the months of whatever period the database currently has selected, so the result
        /// changes whenever that selection changes.
        /// </summary>
        public double GetTotal()
        {
            return Cyreren.Helpers.Datas.Mes.GetMeses(_virtualDatabase.GetPeriodoSelecionado()).Count();
        }

        /// <summary>
        /// Delegates to the three-argument overload with todasAsVendas set to false.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Wraps the two dates in a Periodo and counts the months GetMeses yields for it. The
            // day-level boundaries are handled by the helper and not here.
            return Cyreren.Helpers.Datas.Mes.GetMeses(new Periodo(dataInicial, dataFinal)).Count();
        }

        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Min and Max on an empty vendas list throw InvalidOperationException, so the caller
            // must pass at least one sale.
            DateOnly dataInicial = vendas.Min(x => x.Emissao);
            // The range runs from the earliest emission date to the latest, whatever order the
            // list is in. Sales emitted from 15 Jan to 3 Mar give a Periodo from 15 Jan to 3 Mar,
            // whose months are counted by the helper.
            DateOnly dataFinal = vendas.Max(x => x.Emissao);

            return Cyreren.Helpers.Datas.Mes.GetMeses(new Periodo(dataInicial, dataFinal)).Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return null;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return null;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return null;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return null;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return null;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return null;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return null;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return null;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return null;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return null;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return null;
        }

        public string GetAjudaTotal(double total)
        {
            // The exact comparison with 1 picks the singular only when total is exactly 1.0. Zero
            // and fractional totals take the plural.
            string nomeTipo = total == 1 ? NomeSingular : NomePlural;
            // ToLower follows the current culture. A total of 1 gives "Há 1 mês no período.", and
            // a total of 3 gives "Há 3 meses no período."
            return $"Há {FormatoTotal(total)} {nomeTipo.ToLower()} no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            return "";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }

        // No entity breakdown for a period element (as in Trimestre).
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
        /// <summary>
        /// Together with the other single-argument todasAsVendas overloads below, this throws
        /// instead of returning null, so a caller sees an exception here rather than an empty
        /// result.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas) => throw new NotSupportedException();
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) => throw new NotSupportedException();
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) => throw new NotSupportedException();
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) => throw new NotSupportedException();
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
    }
}
