/*
 * Computes the liters-sold metric for reports: it joins sale records with their item records from
 * the in-memory Database and sums each item's Litros field. Totals come overall, within an
 * inclusive date range, per entity or per period. Per-entity grouping is delegated to the
 * IElementoFiltro passed in, and per-period grouping uses a caller-supplied function that maps a
 * date to a Periodo. Display data comes from the Database's type descriptions and from WPF
 * application resources. The help-text methods turn a total into a sentence, choosing the singular
 * or plural name.
 */
using ValraRen.Helpers;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class Litros : IElemento, IElementoNumerico
    {
        private readonly Database _virtualDatabase;

        public eTipoSelecao TipoElemento => eTipoSelecao.Litros;

        public eTipo? TipoBanco => eTipo.Litros;

        /// <summary>
        /// Looked up from the database on every read, so the description follows whatever the
        /// Database currently returns for this type.
        /// </summary>
        public string NomeSingular => TipoBanco == null ? "" : _virtualDatabase.DescricaoTipoSingular((eTipo)TipoBanco);

        public string NomePlural => TipoBanco == null ? "" : _virtualDatabase.DescricaoTipoPlural((eTipo)TipoBanco);

        /// <summary>
        /// FindResource needs a running WPF Application and throws if the resource key is not
        /// found; the cast fails if the resource is not an ImageSource.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeLitros");

        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeLitros");

        public bool PermiteHistorico => true;

        public bool PermiteFiltroDados => false;

        /// <summary>
        /// N2 gives two decimals with group separators in the current culture, e.g. 1234.5 becomes
        /// "1,234.50" in en-US.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N2}", valor);

        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);

        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public bool RankingInvertido => false;

        /// <summary>
        /// Access is decided by the database flag, not by this class.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.PossuiLitros;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Quantidade;

        public string Descricao => "Quantidade total de " + NomePlural.ToLower() + " vendidos(as). Informação atrelada ao item do pedido";

        public string Sigla => NomePlural;

        public Litros(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Sums Litros over every record in VendasProduto with no date filter; an empty collection
        /// gives 0.
        /// </summary>
        public double GetTotal()
        {
            return Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Litros));
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Defaults to the ForaPeriodo collections rather than all sales.
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The flag switches both sides of the join together. It is an inner join on VendaID,
            // so items whose sale is missing from the chosen sales set are dropped. Both range
            // ends are inclusive, so a sale emitted on the final date counts.
            return (from vendaProduto in (todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo)
                    join venda in (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo) on vendaProduto.VendaID equals venda.ID
                    select new { vendaProduto, venda }
                   into a
                    where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
                    select a.vendaProduto.Litros).Sum();
        }

        /// <summary>
        /// Sums Litros over the supplied item list; an empty list gives 0.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendasProdutos.Sum(x => x.Litros);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // Each entity's item group is summed and boxed to object to fit the shared dictionary
            // shape; ToDictionary throws if the filter yields the same Entidade twice.
            return elemento.GetVendasProdutosPorEntidade(todasAsVendas)
                .Select(x => new { x.Key, Litros = x.Value.Sum(vendaProduto => vendaProduto.Litros) })
                .ToDictionary(x => x.Key, x => (object)x.Litros);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Same summing as above, over the items the filter selects for the inclusive date
            // range.
            return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new { x.Key, Litros = x.Value.Sum(vendaProduto => vendaProduto.Litros) })
                .ToDictionary(x => x.Key, x => (object)x.Litros);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Same summing, but the filter groups the caller's own sales and items instead of
            // database collections.
            return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                        .Select(x => new { x.Key, Litros = x.Value.Sum(vendaProduto => vendaProduto.Litros) })
                        .ToDictionary(x => x.Key, x => (object)x.Litros);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // getPeriodo runs once per joined row. Grouping uses Periodo's equality, so dates in
            // one period must give equal keys. For example, with a monthly mapping, items from
            // sales on 3 and 20 March merge into one sum. Periods without sales are absent, not
            // zero.
            return (from venda in _virtualDatabase.Vendas
                    join vendaProduto in _virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
                    group vendaProduto by getPeriodo(venda.Emissao) into g
                    select new
                    {
                        Periodo = g.Key,
                        Litros = g.Sum(x => x.Litros)
                    })
                   .ToDictionary(x => x.Periodo, x => (object)x.Litros);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Uses the ForaPeriodo collections with an inclusive date filter before grouping.
            return (from venda in _virtualDatabase.VendasForaPeriodo
                    join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo on venda.ID equals vendaProduto.VendaID
                    where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                    group vendaProduto by getPeriodo(venda.Emissao) into g
                    select new
                    {
                        Periodo = g.Key,
                        Litros = g.Sum(x => x.Litros)
                    })
                   .ToDictionary(x => x.Periodo, x => (object)x.Litros);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Items whose VendaID has no matching sale in vendas are left out of every period.
            return (from venda in vendas
                    join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                    group vendaProduto by getPeriodo(venda.Emissao) into g
                    select new
                    {
                        Periodo = g.Key,
                        Litros = g.Sum(x => x.Litros)
                    })
                   .ToDictionary(x => x.Periodo, x => (object)x.Litros);
        }

        /// <summary>
        /// The singular is chosen only for an exact 1; a total of 1.004 prints as "1.00" but takes
        /// the plural name.
        /// </summary>
        public string GetAjudaTotal(double total) => $"Foram vendidos {FormatoTotal(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} no período.";

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"São vendidos, em média, {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} por {nomePeriodo}.";

        public string GetAjudaMediaPorCliente(double total)
        {
            var unidadeMedida = (total == 1 ? NomeSingular : NomePlural).ToLower();
            return $"Cada cliente compra, em média, {FormatoMedia(total)} {unidadeMedida.ToLower()}.";
        }
    }
}
