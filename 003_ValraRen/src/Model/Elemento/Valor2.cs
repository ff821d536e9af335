using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace ValraRen.Model.Elemento
{
    public class Valor2 : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Source of type descriptions, the access flag and every sales collection summed here,
        /// fixed at construction.
        /// </summary>
        private readonly Database _virtualDatabase;

        public Views.Controls.PopupSelecao.eTipoSelecao TipoElemento => Views.Controls.PopupSelecao.eTipoSelecao.ValorAdicional2;

        public Cyreren.Services.Model.eTipo? TipoBanco => Cyreren.Services.Model.eTipo.Valor2;

        /// <summary>
        /// TipoBanco always returns a value in this class, so the name always comes from the
        /// database and the empty fallback is never used.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// FindResource throws if the key is missing from the application resources, and the cast
        /// fails if the resource is not an ImageSource.
        /// </summary>
        public System.Windows.Media.ImageSource Icone => (System.Windows.Media.ImageSource)Application.Current.FindResource("IconeValorAdicional2");

        public System.Windows.Media.SolidColorBrush Cor => (System.Windows.Media.SolidColorBrush)Application.Current.FindResource("CorIconeValorAdicional2");

        public bool PermiteHistorico => true;

        public bool PermiteFiltroDados => false;

        /// <summary>
        /// The "C" format follows the current culture's currency symbol and decimals, so the same
        /// total can render differently per machine.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:C}", valor);

        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:C}", valor);

        public Type Type => typeof(decimal);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;

        public bool RankingInvertido => false;

        public bool PossuiAcesso => _virtualDatabase.PossuiValor2;

        /// <summary>
        /// Built from NomePlural, so the label changes with the database's plural description.
        /// </summary>
        public string Descricao => "Total em " + NomePlural;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Valor;

        public string Sigla => NomePlural;

        public Valor2(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// No date filter: sums every line currently in VendasProduto.
        /// </summary>
        public double GetTotal()
        {
            return Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Valor2));
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The flag picks both the line source and the sale source together; the inner join drops
        /// lines whose VendaID has no matching sale, and both bounds are inclusive, so a sale
        /// emitted on dataFinal counts.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return Convert.ToDouble((from vendaProduto in todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo
                                     join venda in todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo
                                     on vendaProduto.VendaID equals venda.ID
                                     select new { vendaProduto, venda })
                                    .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                    .Select(a => a.vendaProduto.Valor2)
                                    .Sum());
        }

        /// <summary>
        /// Sums every supplied line without matching it to a sale.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return Convert.ToDouble(vendasProdutos.Sum(x => x.Valor2));
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // Grouping is done by the filter element; this only sums each group, so entities it
            // does not return are absent, and callers must unbox each value to the Sum's result
            // type.
            return elemento.GetVendasProdutosPorEntidade(todasAsVendas).Select(x => new { x.Key, Soma = x.Value.Sum(vendaProduto => vendaProduto.Valor2) })
                .ToDictionary(x => x.Key, x => (object)x.Soma);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x => new { x.Key, Soma = x.Value.Sum(vendaProduto => vendaProduto.Valor2) })
                .ToDictionary(x => x.Key, x => (object)x.Soma);
        }

        /// <summary>
        /// Same per-entity summing, over the supplied sales and lines instead of database
        /// collections.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos).Select(x => new { x.Key, Soma = x.Value.Sum(vendaProduto => vendaProduto.Valor2) })
                .ToDictionary(x => x.Key, x => (object)x.Soma);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // getPeriodo runs once per joined row; sales without lines yield no rows, so periods
            // with no lines are absent. Example: with a month mapper, two March lines of 10 and 5
            // give March → 15.
            return (from venda in _virtualDatabase.Vendas
                    join vendaProduto in _virtualDatabase.VendasProduto
                    on venda.ID equals vendaProduto.VendaID
                    select new { venda, vendaProduto })
                        .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                        .Select(g => new { Periodo = g.Key, Valor2 = g.Sum(x => x.Valor2) })
                        .ToDictionary(x => x.Periodo, x => (object)x.Valor2);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Always reads the VendasForaPeriodo collections; there is no overload here that
            // switches to TodasVendas.
            return (from venda in _virtualDatabase.VendasForaPeriodo
                    join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo
                    on venda.ID equals vendaProduto.VendaID
                    select new { venda, vendaProduto })
                        .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                        .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                        .Select(g => new { Periodo = g.Key, Valor = g.Sum(x => x.Valor2) })
                        .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Lines whose sale is not in the supplied vendas list are dropped by the join and are
            // not counted.
            return (from venda in vendas
                    join vendaProduto in vendasProdutos
                    on venda.ID equals vendaProduto.VendaID
                    select new { venda, vendaProduto })
                        .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.vendaProduto)
                        .Select(g => new { Periodo = g.Key, Valor = g.Sum(x => x.Valor2) })
                        .ToDictionary(x => x.Periodo, x => (object)x.Valor);
        }

        public string GetAjudaTotal(double total)
        {
            // Formats with the currency formatter and lowercases the plural name so it reads
            // mid-sentence.
            return $"Houve {FormatoTotal(total)} em {NomePlural.ToLower()} no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // nomePeriodo is inserted exactly as given, so the caller supplies its wording and
            // case.
            return $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por {nomePeriodo}, em média.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            // Uses the same currency format as the per-period message; only the divisor wording
            // differs.
            return $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por cliente, em média.";
        }
    }
}
