/*
 * Represents the quarter as a date-category element for the selection popup and filters, with
 * fixed display data and help text. Its only real computation is counting how many quarters a
 * period spans through Cyreren.Helpers.Datas.Trimestre.GetTrimestres. That period comes from the
 * virtual database's selected period, from two explicit dates, or from the emission dates of a
 * list of sales. Per-entity groupings, queries and per-period totals carry no data here: some
 * return null and others throw NotSupportedException, so callers must know which they are calling.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento
{
    public class Trimestre : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Set once by the constructor and read only by the parameterless GetTotal, which asks it
        /// for the currently selected period.
        /// </summary>
        private readonly Database _virtualDatabase;

        #region Dados da interface visual

        public string NomeSingular => "Trimestre";
        public string NomePlural => "Trimestres";
        /// <summary>
        /// Looked up from the WPF application resources on every access, so Application.Current
        /// must exist and hold the key, or FindResource throws; the same holds for Cor below.
        /// </summary>
        public System.Windows.Media.ImageSource Icone => (System.Windows.Media.ImageSource)System.Windows.Application.Current.FindResource("IconeTrimestre");
        public System.Windows.Media.SolidColorBrush Cor => (System.Windows.Media.SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeTrimestre");
        /// <summary>
        /// Fixed flags: no history, no data filter and no database type, so anything that checks
        /// these skips those features for quarters.
        /// </summary>
        public bool PermiteHistorico => false;
        public bool PermiteFiltroDados => false;
        public eTipo? TipoBanco => null;
        public eTipoSelecao TipoElemento => eTipoSelecao.Trimestre;
        /// <summary>
        /// Each access returns a new delegate that formats with N0 in the current culture: grouping
        /// separators and no decimals, so 1234 shows as "1,234" under en-US and 2.6 is rounded to
        /// "3".
        /// </summary>
        public Func<double, string> FormatoTotal
        {
            get
            {
                return (valor) =>
                {
                    return $"{valor:N0}";
                };
            }
        }

        /// <summary>
        /// Same pattern as FormatoTotal but with two decimals, so 2.5 becomes "2.50".
        /// </summary>
        public Func<double, string> FormatoMedia
        {
            get
            {
                return (valor) =>
                {
                    return $"{valor:N2}";
                };
            }
        }

        public Type Type => typeof(Trimestre);
        public bool RankingInvertido => false;
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Texto;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Data;
        public bool PossuiAcesso => true;

        public string Descricao => "Período de 3 meses";

        #endregion

        #region IElemento

        /// <summary>
        /// The short label reuses the plural name, so Sigla reads "Trimestres".
        /// </summary>
        public string Sigla => NomePlural;

        #endregion

        /// <summary>
        /// The reference is stored without a null check, so a null database only fails later, when
        /// the parameterless GetTotal calls GetPeriodoSelecionado.
        /// </summary>
        public Trimestre(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }


        #region IElementoFiltro

        /// <summary>
        /// Asking for the entities of this element always throws; code that lists entities must not
        /// be routed here.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Counts the quarters covered by whatever period is selected in the virtual database at
        /// call time, so the result changes when the selection changes.
        /// </summary>
        public double GetTotal()
        {
            return Cyreren.Helpers.Datas.Trimestre.GetTrimestres(_virtualDatabase.GetPeriodoSelecionado()).Count();
        }

        /// <summary>
        /// Forwards with todasVendas set to false, which the three-argument overload does not read
        /// anyway.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The todasVendas flag is ignored: the count depends only on the two dates, which are
        /// wrapped in a Periodo and passed to GetTrimestres; the result is the length of the
        /// returned array.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            return Cyreren.Helpers.Datas.Trimestre.GetTrimestres(new Periodo(dataInicial, dataFinal)).Length;
        }

        /// <summary>
        /// The period runs from the earliest to the latest Emissao in vendas, so vendas must hold
        /// at least one sale; vendasProdutos is not read. For example, sales dated in February and
        /// in August give a period from February to August, which is then passed to GetTrimestres.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var dataInicial = vendas.Min(x => x.Emissao);
            var dataFinal = vendas.Max(x => x.Emissao);

            var periodo = new Periodo(dataInicial, dataFinal);
            return Cyreren.Helpers.Datas.Trimestre.GetTrimestres(periodo).Length;
        }

        /// <summary>
        /// This and the grouping, query and per-period members below return null and hold no data;
        /// the null-forgiving operator only silences the nullable warning, so callers get a real
        /// null and must check for it.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null!;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null!;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return null!;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return null!;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null!;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return null!;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return null!;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null!;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null!;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return null!;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return null!;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return null!;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return null!;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return null!;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return null!;
        }


        /// <summary>
        /// The singular name is used only when total equals exactly 1. Thus 1 gives "Há 1 trimestre
        /// no período." and 4 gives "Há 4 trimestres no período.", with the name lowercased and the
        /// number formatted by FormatoTotal.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            var nome = total == 1 ? this.NomeSingular : this.NomePlural;
            return $"Há {this.FormatoTotal.Invoke(total)} {nome.ToLower()} no período.";
        }

        /// <summary>
        /// No average help text exists for quarters, so an empty string is returned;
        /// GetAjudaMediaPorCliente below does the same.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            return "";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }

        /// <summary>
        /// Unlike the null-returning members above, the overloads from here on, which take explicit
        /// sale lists or only the todasAsVendas flag, throw NotSupportedException, so a caller that
        /// expects null will get an exception instead.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            throw new NotSupportedException();
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            throw new NotSupportedException();
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            throw new NotSupportedException();
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            throw new NotSupportedException();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The variant that takes only the element and the flag also throws, while the date-range
        /// variants of GetTotalPorEntidade return null.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            throw new NotSupportedException();
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            throw new NotSupportedException();
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            throw new NotSupportedException();
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            throw new NotSupportedException();
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            throw new NotSupportedException();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            throw new NotSupportedException();
        }
        #endregion

    }
}
