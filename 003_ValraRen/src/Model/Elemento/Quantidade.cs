/*
 * Computes sales quantity totals for the reporting element called "Quantidade", reading sale rows
 * and their product rows from the shared in-memory Database given at construction. Each total sums
 * the product rows' Quantidade, either over everything, over a date range, per entity (the
 * grouping comes from an IElementoFiltro) or per period (the grouping comes from a caller-supplied
 * date-to-period function). The other members hold display metadata and help text, and that text
 * reuses the two number formatters.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;
using Entidade = ValraRen.VirtualDatabase.DataModel.Entidade;

namespace ValraRen.Model.Elemento
{
    public class Quantidade : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Only read by the query methods; this class never changes it.
        /// </summary>
        private readonly Database _virtualDatabase;

        public eTipoSelecao TipoElemento => eTipoSelecao.Quantidade;

        /// <summary>
        /// Returns null.
        /// </summary>
        public eTipo? TipoBanco => default;

        public string NomeSingular => "Quantidade";
        public string NomePlural => "Quantidade";

        /// <summary>
        /// FindResource throws if the key is missing from the application resources, so each read
        /// of Icone or Cor needs those keys defined.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeQuantidade");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeQuantidade");

        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => false;

        /// <summary>
        /// N0 rounds to whole numbers with group separators in the current culture, e.g. 1234.6
        /// becomes "1,235" under en-US.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);

        /// <summary>
        /// N2 keeps two decimals, so an average of 2.5 becomes "2.50" under en-US.
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);

        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public bool RankingInvertido => false;

        public bool PossuiAcesso => true;

        public string Descricao => "Quantidade total vendida";

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Quantidade;

        /// <summary>
        /// Same text as NomePlural.
        /// </summary>
        public string Sigla => NomePlural;

        public Quantidade(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public double GetTotal()
        {
            // Sums every row in VendasProduto with no date filter; an empty set gives 0.
            return Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Quantidade));
        }

        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Only the product rows are summed; the sales list has no effect on the result.
            return vendasProdutos.Sum(x => x.Quantidade);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Uses the ForaPeriodo collections by default.
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            // The flag picks the source: false uses the ForaPeriodo collections, true the Todas
            // collections. Product rows are joined to their sale by VendaID, and both bounds are
            // inclusive, so a range from the 1st to the 31st includes sales issued on both days.
            // No matches give 0.
            return (from vendaProduto in (!todasVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto)
                    join venda in (!todasVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas) on vendaProduto.VendaID equals venda.ID
                    select new { vendaProduto, venda }).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <=
                    dataFinal).Select(a => a.vendaProduto.Quantidade).Sum();
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // The filter element groups the product rows by entity; each group's quantities are
            // summed and boxed as object to fit the shared dictionary type. Entities the filter
            // returns no group for do not appear.
            return elemento.GetVendasProdutosPorEntidade(todasAsVendas).Select(x =>
                    new { x.Key, Value = x.Value.Sum(vendaProduto => vendaProduto.Quantidade) }).
                    ToDictionary(x => x.Key, x => (object)x.Value);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Same summing as the overload above, but the filter element also limits the rows to
            // the given dates.
            return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x =>
                    new { x.Key, Value = x.Value.Sum(vendaProduto => vendaProduto.Quantidade) }).
                    ToDictionary(x => x.Key, x => (object)x.Value);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento,
            IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // The grouping uses only the given sales and product rows instead of the database.
            return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos).Select(x =>
                    new { x.Key, Value = x.Value.Sum(vendaProduto => vendaProduto.Quantidade) }).
                    ToDictionary(x => x.Key, x => (object)x.Value);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // getPeriodo maps each sale's issue date to a period key. For example, with a month
            // mapping, rows of 2 and 5 units issued on the 3rd and 20th of one month become a
            // single entry of 7. Periods with no sales get no entry.
            return (from venda in _virtualDatabase.Vendas
                    join vendaProduto in _virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
                    select new { venda, vendaProduto })
                 .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                 .Select(g => new { Periodo = g.Key, Quantidade = g.Sum(x => x.Quantidade) })
                 .ToDictionary(x => x.Periodo, x => (object)x.Quantidade);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Same grouping as above, but over the ForaPeriodo collections, with inclusive date
            // bounds applied before grouping.
            return (from venda in _virtualDatabase.VendasForaPeriodo
                    join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo on venda.ID equals vendaProduto.VendaID
                    select new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new { Periodo = g.Key, Quantidade = g.Sum(x => x.Quantidade) })
                .ToDictionary(x => x.Periodo, x => (object)x.Quantidade);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Groups only the given lists, so product rows whose VendaID matches none of the given
            // sales are left out.
            return (from venda in vendas
                    join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                    select new { venda, vendaProduto })
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new { Periodo = g.Key, Quantidade = g.Sum(x => x.Quantidade) })
                .ToDictionary(x => x.Periodo, x => (object)x.Quantidade);
        }

        public string GetAjudaTotal(double total)
        {
            // Formats the total with FormatoTotal, so it shows no decimals.
            return $"A quantidade total vendida no período foi de {FormatoTotal(total)}.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // The text always says "per month" and uses the two-decimal FormatoMedia.
            return $"A quantidade média vendida por mês é de {FormatoMedia(total)}.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            return $"A quantidade média vendida por cliente é de {FormatoMedia(total)}.";
        }
    }
}
