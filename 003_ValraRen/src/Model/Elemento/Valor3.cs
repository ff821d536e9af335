/*
 * Models an extra monetary value (Valor3) recorded on sale items as a numeric element, reading
 * from a shared in-memory database passed to the constructor. Every total sums the Valor3 field of
 * sale items. The whole set can be summed, items can be joined to their sales by ID to filter on
 * emission date, per-entity grouping can be delegated to an IElementoFiltro, or items can be
 * grouped by a caller-supplied period function. Display names come from the database type
 * descriptions and feed Descricao, Sigla and the currency-formatted help sentences.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;

namespace ValraRen.Model.Elemento
{
    public class Valor3 : IElemento, IElementoNumerico
    {
        #region Variaveis
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
        #endregion

        #region Propriedades
        public Views.Controls.PopupSelecao.eTipoSelecao TipoElemento { get { return Views.Controls.PopupSelecao.eTipoSelecao.ValorAdicional3; } }
        public Cyreren.Services.Model.eTipo? TipoBanco { get { return Cyreren.Services.Model.eTipo.Valor3; } }
        /// <summary>
        /// TipoBanco always returns a value here, so the name is always looked up in the database
        /// for type Valor3 and the empty-string branch is not reached.
        /// </summary>
        public string NomeSingular { get { return (TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : ""); } }
        public string NomePlural { get { return (TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : ""); } }
        /// <summary>
        /// FindResource throws if the key is missing from the application resources, and it needs
        /// Application.Current to exist, so this cannot be read outside a running WPF application.
        /// </summary>
        public System.Windows.Media.ImageSource Icone { get { return (System.Windows.Media.ImageSource)System.Windows.Application.Current.FindResource("IconeValorAdicional3"); } }
        public System.Windows.Media.SolidColorBrush Cor { get { return (System.Windows.Media.SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeValorAdicional3"); } }

        public bool PermiteHistorico { get { return true; } }
        public bool PermiteFiltroDados { get { return false; } }
        /// <summary>
        /// "{0:C}" formats with the current culture's currency, e.g. 1234.5 under pt-BR gives "R$
        /// 1.234,50"; the average uses the same format.
        /// </summary>
        public Func<double, string> FormatoTotal { get { return (valor) => { return string.Format("{0:C}", valor); }; } }
        public Func<double, string> FormatoMedia { get { return (valor) => { return string.Format("{0:C}", valor); }; } }
        public Type Type { get { return typeof(decimal); } }
        public eEstiloTotalColuna EstiloTotalColuna { get { return eEstiloTotalColuna.Dinheiro; } }
        public bool RankingInvertido { get { return false; } }
        public eCategoriaElemento CategoriaElemento { get { return eCategoriaElemento.Valor; } }

        /// <summary>
        /// Read from the database on every access, so it follows any change in the database's
        /// access flag.
        /// </summary>
        public bool PossuiAcesso { get { return _virtualDatabase.PossuiValor3; } }
        #endregion
        public string Descricao { get { return "Total em " + NomePlural; } }
        public string Sigla { get { return NomePlural; } }
        #region Construtores
        public Valor3(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }
        #endregion

        #region Metodos

        public double GetTotal()
        {
            // Sums every item in VendasProduto with no date filter or join, then converts the
            // result to double.
            return Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Valor3));
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // With todasAsVendas false, items and sales come from the ForaPeriodo collections;
            // with true, from the Todas collections. Both sides of the join use the same choice.
            IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProduto = (!todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto);
            IEnumerable<VirtualDatabase.DataModel.Venda> vendas = (!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas);

            // This is an inner join on VendaID = ID, so items whose sale is missing from the
            // chosen collection are dropped. The date filter is inclusive at both ends, so
            // dataInicial == dataFinal keeps exactly that day's sales. If nothing matches, the sum
            // is 0.
            return (double)vendasProduto.Join(vendas,
                vendaProduto => vendaProduto.VendaID,
                venda => venda.ID,
                (vendaProduto, venda) => new { vendaProduto, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.vendaProduto.Valor3)
                .Sum();
        }

        public double GetTotal(List<VirtualDatabase.DataModel.Venda> vendas, List<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // Sums Valor3 over every item in vendasProdutos as given, with no join or date filter.
            return (double)vendasProdutos.Sum(x => x.Valor3);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // The element decides how items are grouped per entity. Each group's Valor3 is summed
            // and stored boxed as object without conversion to double, unlike GetTotal.
            return elemento.GetVendasProdutosPorEntidade(todasAsVendas)
                .Select(x => new { Elemento = x.Key, ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor3) })
                .ToDictionary(x => x.Elemento, x => (object)x.ValorTotal);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Same per-entity sum, but the element applies the date range and the todasAsVendas
            // source choice before grouping.
            return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new { Elemento = x.Key, ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor3) })
                .ToDictionary(x => x.Elemento, x => (object)x.ValorTotal);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // Groups only the supplied sales and items, so the caller controls the data set, for
            // example a subset already filtered elsewhere.
            return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                .Select(x => new { Elemento = x.Key, ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor3) })
                .ToDictionary(x => x.Elemento, x => (object)x.ValorTotal);
        }

        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo)
        {
            // Each joined item is bucketed by getPeriodo applied to its sale's emission date.
            // Periods with no sales do not appear in the result. GroupBy yields distinct keys, so
            // ToDictionary does not meet duplicates.
            return _virtualDatabase.Vendas
                .Join(_virtualDatabase.VendasProduto,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new { Periodo = g.Key, Valor3 = g.Sum(x => x.Valor3) })
                .ToDictionary(x => x.Periodo, x => (object)x.Valor3);
        }

        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Unlike the overload without dates, this reads the ForaPeriodo collections and
            // filters emission dates inclusively before grouping.
            return _virtualDatabase.VendasForaPeriodo
                .Join(_virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new { Periodo = g.Key, Valor = g.Sum(x => x.Valor3) })
                .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }

        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo, List<VirtualDatabase.DataModel.Venda> vendas, List<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // Groups the supplied lists instead of the database, so any sale or item missing from
            // the other list drops out through the inner join.
            return vendas
                .Join(vendasProdutos,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new { Periodo = g.Key, Valor = g.Sum(x => x.Valor3) })
                .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }

        public string GetAjudaTotal(double total)
        {
            // NomePlural is lowercased with the current culture to fit inside the sentence.
            return string.Format("Houve {0} em {1} no período.", FormatoTotal(total), NomePlural.ToLower());
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // nomePeriodo is inserted as given, so the caller supplies its wording and case.
            return string.Format("Há um total de {0} em {1} por {2}, em média.", FormatoMedia(total), NomePlural.ToLower(), nomePeriodo);
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            return string.Format("Há um total de {0} em {1} por cliente, em média.", FormatoMedia(total), NomePlural.ToLower());
        }

        #endregion
    }
}
