/*
 * Describes the week as a date-category element that the reporting and filter code can pick, with
 * its names, icon, colour, number formats and help text. Every total it computes is the count of
 * weeks that Cyreren.Helpers.Datas.Semana.GetSemanas yields for a date range. That range comes
 * from the selected dates on the shared virtual database, from explicit arguments, or from the
 * earliest and latest sale emission. The per-entity, per-client and per-period queries produce no
 * grouping: the older overloads return null and the newer ones throw NotSupportedException.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase;
using ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Cyreren.Services;
using Cyreren.Services.Model;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Implements both IElemento and IElementoFiltro, so it can be used wherever either interface
    /// is expected, including as the filter argument of another element's GetTotalPorEntidade.
    /// </summary>
    public class Semana : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Shared database whose selected date range drives the parameterless GetTotal; it is read
        /// at call time, so that total follows later changes to the selection.
        /// </summary>
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;

        public string NomeSingular => "Semana";
        public string NomePlural => "Semanas";

        /// <summary>
        /// The icon and colour are looked up in the application's resources on every access and are
        /// not cached; FindResource throws if the key is absent, and the cast fails if the resource
        /// is of another type.
        /// </summary>
        public ImageSource? Icone => (ImageSource)Application.Current.FindResource("IconeSemana");
        public SolidColorBrush? Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeSemana");

        public bool PermiteHistorico => false;
        public bool PermiteFiltroDados => false;

        public eTipo? TipoBanco => null;
        public eTipoSelecao TipoElemento => eTipoSelecao.Semana;

        /// <summary>
        /// N0 uses the current culture and rounds to a whole number, so 1234 shows as "1,234" under
        /// an English culture; the average format below keeps two decimals, so 2.5 shows as "2.50".
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);
        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);

        public Type Type => typeof(Semana);

        public bool RankingInvertido => false;
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Texto;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Data;

        /// <summary>
        /// Access is granted with no check against the user or the database.
        /// </summary>
        public bool PossuiAcesso => true;

        public string Descricao => "Período de até 7 dias, de segunda à domingo";

        /// <summary>
        /// The short label is the plural name, "Semanas".
        /// </summary>
        public string Sigla => NomePlural;

        public Semana(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public double GetTotal()
        {
            // The count depends only on the two selected dates, not on which sales fall in them.
            return Cyreren.Helpers.Datas.Semana.GetSemanas(_virtualDatabase.DataInicialSelecionada, _virtualDatabase.DataFinalSelecionada).Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false for the sales flag, which has no effect because the week count ignores
            // it.
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            // The flag is accepted for interface compatibility and ignored; the result is just the
            // number of items the helper enumerates between the two dates.
            return Cyreren.Helpers.Datas.Semana.GetSemanas(dataInicial, dataFinal).Count();
        }

        /// <summary>
        /// Only the sales list is used; vendasProdutos is ignored.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Min and Max span the earliest and latest Emissao, so sales from Monday to the next
            // Tuesday give a range across two calendar weeks; an empty vendas list makes Min throw
            // InvalidOperationException before any counting.
            var periodoInicial = vendas.Min(x => x.Emissao);
            var periodoFinal = vendas.Max(x => x.Emissao);

            return Cyreren.Helpers.Datas.Semana.GetSemanas(periodoInicial, periodoFinal).Count();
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
            // Plural is chosen whenever total is not exactly 1 and the name is lower-cased, so 1
            // gives "Há 1 semana no período." and 3 gives "Há 3 semanas no período."
            return $"Há {FormatoTotal(total)} {(total != 1 ? NomePlural : NomeSingular).ToLower()} no período.";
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
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
        /// <summary>
        /// These overloads compile against the interfaces but fail only when called, so a caller
        /// holding an IElemento must avoid them for this element or catch NotSupportedException.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas) => throw new NotSupportedException();
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) => throw new NotSupportedException();
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) => throw new NotSupportedException();
        /// <summary>
        /// The filter overload with a sales flag also throws, unlike the filter overloads above
        /// that return null, so callers must handle both outcomes for this element.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) => throw new NotSupportedException();
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas) => throw new NotSupportedException();
    }

}
