/*
 * Models the two-month period as a date-category reporting element. It supplies names, icon and
 * colour resources, number formats and help text, and counts two-month periods in a date range.
 * Each total overload builds or fetches a Periodo, passes it to Datas.Bimestre.GetBimestres and
 * returns how many periods come back. The only state is the Database given to the constructor,
 * which the parameterless GetTotal reads for the selected period. The per-entity, per-period and
 * query members give no data: some return null and others throw NotSupportedException.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Datas = Cyreren.Helpers.Datas;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Every property is computed on each read; none caches a value.
    /// </summary>
    public class Bimestre : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Only the parameterless GetTotal reads this, to get the currently selected period.
        /// </summary>
        private readonly Database _virtualDatabase;

        public Bimestre(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public string NomeSingular => "Bimestre";
        public string NomePlural => "Bimestres";
        public string Sigla => NomePlural;
        /// <summary>
        /// FindResource searches the application's resources on every access and throws
        /// ResourceNotFoundException when the key is absent, so it needs Application.Current set
        /// and the key defined; Cor below has the same rule.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeBimestre");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeBimestre");
        public bool PermiteHistorico => false;
        public bool PermiteFiltroDados => false;
        public eTipo? TipoBanco => null;
        public eTipoSelecao TipoElemento => eTipoSelecao.Bimestre;
        /// <summary>
        /// N0 rounds to a whole number with group separators for the current culture, so 12 gives
        /// "12" and, in an en-US culture, 1234 gives "1,234".
        /// </summary>
        public Func<double, string> FormatoTotal => valor => string.Format("{0:N0}", valor);
        /// <summary>
        /// N2 keeps two decimals, so 1.5 gives "1.50" in an en-US culture.
        /// </summary>
        public Func<double, string> FormatoMedia => valor => string.Format("{0:N2}", valor);
        public Type Type => typeof(Bimestre);
        public bool RankingInvertido => false;
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Texto;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Data;
        public bool PossuiAcesso => true;
        public string Descricao => "Período de 2 meses";
        /// <summary>
        /// The result is the length of the array of periods that GetBimestres returns for the
        /// selected period, as a double to match the interface.
        /// </summary>
        public double GetTotal() => Datas.Bimestre.GetBimestres(_virtualDatabase.GetPeriodoSelecionado()).Length;
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);
        /// <summary>
        /// The todasAsVendas flag is ignored, so the previous overload gives the same result
        /// whatever flag it passes.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => Datas.Bimestre.GetBimestres(new Periodo(dataInicial, dataFinal)).Length;
        /// <summary>
        /// Only the earliest and latest Emissao in vendas bound the range; vendasProdutos is not
        /// used, and Count() on the returned array equals its Length.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) => Datas.Bimestre.GetBimestres(new Periodo(vendas.Min(x => x.Emissao), vendas.Max(x => x.Emissao))).Count();
        /// <summary>
        /// These overloads return null rather than throwing, so callers must treat null as no
        /// breakdown for this element.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>>? GetVendasProdutosPorEntidade() => null;
        public Dictionary<Entidade, IEnumerable<VendaProduto>>? GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => null;
        public Dictionary<Entidade, IEnumerable<VendaProduto>>? GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;
        public Dictionary<Entidade, IEnumerable<Venda>>? GetVendasPorEntidade() => null;
        public Dictionary<Entidade, IEnumerable<Venda>>? GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => null;
        public Dictionary<Entidade, IEnumerable<Venda>>? GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>>? GetClientesPorEntidade() => null;
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>>? GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => null;
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>>? GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;
        public Dictionary<Entidade, object>? GetTotalPorEntidade(IElementoFiltro elemento) => null;
        public Dictionary<Entidade, object>? GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => null;
        public Dictionary<Entidade, object>? GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;
        public Dictionary<Entidade, object>? GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => null;
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() => null;
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) => null;
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() => null;
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal) => null;
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => null;
        /// <summary>
        /// Grouping totals by period is also unavailable and yields null, even though this element
        /// is itself a period.
        /// </summary>
        public Dictionary<Periodo, object>? GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) => null;
        public Dictionary<Periodo, object>? GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) => null;
        public Dictionary<Periodo, object>? GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) => null;

        public string GetAjudaTotal(double total)
        {
            // The count picks the word, so a total of 1 gives "bimestre" and any other value, 0
            // included, gives "bimestres". A total of 6 yields "Há 6 bimestres no período."
            var nome = (total == 1 ? NomeSingular : NomePlural).ToLower();

            return $"Há {FormatoTotal(total)} {nome} no período.";
        }

        /// <summary>
        /// Returns an empty string, so total and nomePeriodo have no effect.
        /// GetAjudaMediaPorCliente below behaves the same way.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {

            return "";
        }

        public string GetAjudaMediaPorCliente(double total) => "";

        /// <summary>
        /// Null for every options value, matching the date-range overloads of the same name.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>>? GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            return null;
        }

        // No entity breakdown for a period element (as in Trimestre).
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => throw new NotSupportedException();
        /// <summary>
        /// Each of these members throws at runtime. Overloads with the same name but different
        /// parameters return null, so the parameter list decides which behaviour a caller gets.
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
}
