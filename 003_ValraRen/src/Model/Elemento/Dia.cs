/*
 * Describes the "day" element for the reporting model: its display names, icon, colour, number
 * formats and column style. Its totals count whole days between two dates rather than summing
 * sales. The parameterless GetTotal reads the date range currently selected in the injected
 * Database, while the other overloads take their bounds as arguments or derive them from a list of
 * sales. GetAjudaTotal builds its help sentence from FormatoTotal and the singular or plural name.
 */
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows.Media;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using System;
using Cyreren.Helpers.Datas;
using System.Linq;
using ValraRen.Views.Controls.PopupSelecao;
using System.Data.Common;
using System.Windows;

namespace ValraRen.Model.Elemento
{
    public class Dia : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Source of the currently selected date range for the parameterless GetTotal. It is set
        /// once in the constructor and never reassigned.
        /// </summary>
        private readonly Database _virtualDatabase;

        public string NomeSingular => "Dia";

        public string NomePlural => "Dias";

        /// <summary>
        /// Each read repeats the lookup through FindResource, which throws if the key is absent, so
        /// the "IconeDia" resource must exist before the icon is requested.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeDia");

        /// <summary>
        /// Same per-read lookup as Icone, so the "CorIconeDia" brush resource must also be defined.
        /// </summary>
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeDia");

        public bool PermiteHistorico => false;

        public bool PermiteFiltroDados => false;

        public eTipo? TipoBanco => null;

        public eTipoSelecao TipoElemento => eTipoSelecao.Dia;

        /// <summary>
        /// N0 rounds to a whole number with culture group separators, so 1234.6 becomes "1,235" in
        /// an English culture.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => $"{valor:N0}";

        /// <summary>
        /// N2 keeps two decimals, so 2.5 becomes "2.50".
        /// </summary>
        public Func<double, string> FormatoMedia => valor => $"{valor:N2}";

        /// <summary>
        /// Reports DateTime as the element's value type, even though the GetTotal overloads take
        /// DateOnly bounds.
        /// </summary>
        public Type Type => typeof(DateTime);

        public bool RankingInvertido => false;

        /// <summary>
        /// Texto is not one of the cases ElementoExtensions matches, so this element always gets
        /// the default DataGrid cell styles and the "N" format.
        /// </summary>
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Texto;

		public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Data;

		public bool PossuiAcesso => true;

		public string Descricao => "Período de um dia";

		/// <summary>
		/// Reuses the plural name, so the abbreviation shown is "Dias".
		/// </summary>
		public string Sigla => NomePlural;

		public Dia(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Reads both selected dates on every call, with nothing cached, and returns the whole-day
        /// part of their difference. Equal ends give 0, and ends three days apart give 3.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.DataFinalSelecionada.Subtract(_virtualDatabase.DataInicialSelecionada).Days;
        }

        /// <summary>
        /// Applies the same whole-day count to explicit bounds, so a start and end one week apart
        /// give 7.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return dataFinal.Subtract(dataInicial).Days;
        }

        /// <summary>
        /// Because the count depends only on the two dates, todasAsVendas does not change the
        /// result.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return dataFinal.Subtract(dataInicial).Days;
        }
        /// <summary>
        /// Uses the earliest and the latest Emissao among the sales as the range, then takes the
        /// whole days between them. Sales that all fall on the same day give 0.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var inicio = vendas.Min(x => x.Emissao);
            var termino = vendas.Max(x => x.Emissao);
            return termino.Subtract(inicio).Days;
        }
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade() { return null; }
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal) { return null; }
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) { return null; }
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) { return null; }
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() { return null; }
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) { return null; }
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) { return null; }
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) { return null; }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() { return null; }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) { return null; }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) { return null; }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) { return null; }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) { return null; }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) { return null; }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) { return null; }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) { return null; }
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() { return null; }
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) { return null; }
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) { return null; }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() { return null; }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal) { return null; }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) { return null; }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) { return null; }
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) { return null; }
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) { return null; }
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) { return null; }

        /// <summary>
        /// The singular name is chosen only when total equals exactly 1. A total of 1 gives "Há 1
        /// dia no período.", while 5 gives "Há 5 dias no período." A total of 1.4 prints as "1"
        /// under N0 but still takes the plural "dias".
        /// </summary>
        public string GetAjudaTotal(double total) => $"Há {this.FormatoTotal(total)} {(total == 1 ? this.NomeSingular : this.NomePlural).ToLower()} no período.";

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        { return ""; }

        public string GetAjudaMediaPorCliente(double total)
        { return ""; }
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) { throw new NotImplementedException(); }
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) { throw new NotImplementedException(); }
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) { throw new NotImplementedException(); }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) { throw new NotImplementedException(); }
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) { throw new NotImplementedException(); }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) { throw new NotImplementedException(); }
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas) { throw new NotImplementedException(); }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            return null;
        }
    }
}
