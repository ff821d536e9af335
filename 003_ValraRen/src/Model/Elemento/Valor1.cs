/*
 * Provides the Valor1 numeric element for sales analysis. It sums each sale line's Valor1 from the
 * in-memory Database in several ways: overall, over an inclusive date range, per entity and per
 * period, and it formats results as currency. The display names come from the database's type
 * descriptions, and PossuiValor1 decides access. Overloads without todasAsVendas pass false, so by
 * default the ranged queries read the ForaPeriodo collections. Per-entity totals let the filter
 * element group the lines, while per-period totals join sales to lines by ID and group them with
 * the caller's period function.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Helpers;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Database = ValraRen.VirtualDatabase.DataModel.Database;

namespace ValraRen.Model.Elemento
{
    public class Valor1 : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Queried afresh on every call with nothing cached, so each total reflects the database
        /// contents at the moment it is asked for.
        /// </summary>
        private readonly Database _virtualDatabase;

        public eTipoSelecao TipoElemento => eTipoSelecao.ValorAdicional1;

        public Cyreren.Services.Model.eTipo? TipoBanco => Cyreren.Services.Model.eTipo.Valor1;

        /// <summary>
        /// TipoBanco always returns a constant here, so the empty-string branch is never taken in
        /// this class.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

        public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// Looked up on every read; WPF's FindResource throws if the key is missing, and the cast
        /// fails if the resource is not an ImageSource.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValorAdicional1");

        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeValorAdicional1");

        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => false;

        /// <summary>
        /// The "C" format follows the current culture's currency, so the same double shows a
        /// different symbol and separators under a different culture.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => String.Format("{0:C}", valor);

        public Func<double, string> FormatoMedia => valor => String.Format("{0:C}", valor);

        /// <summary>
        /// Declares decimal as the element's value type, while the GetTotal overloads convert their
        /// sums to double.
        /// </summary>
        public Type Type => typeof(decimal);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;

        public bool RankingInvertido => false;

        public bool PossuiAcesso => _virtualDatabase.PossuiValor1;

        public string Descricao => "Total em " + NomePlural;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Valor;

        public string Sigla => NomePlural;

        public Valor1(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Uses the unfiltered VendasProduto set with no date bounds; an empty set sums to 0.
        /// </summary>
        public double GetTotal()
        {
            return Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Valor1));
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The flag switches both sources together, so lines are always joined to sales from the
        /// matching set. The inner join drops lines whose sale is absent, and both bounds are
        /// inclusive: a range of 1 to 31 January counts a sale issued on the 31st. If dataInicial
        /// is after dataFinal, nothing matches and the result is 0.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return (double)(from vendaProduto in (todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo)
                            join venda in (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo) on vendaProduto.VendaID equals venda.ID
                            where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                            select vendaProduto.Valor1).Sum(x => x);
        }

        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return (double)vendasProdutos.Sum(x => x.Valor1);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// The filter element decides which lines belong to each entity, and each entity maps to
        /// the sum of its lines' Valor1. The sum is boxed as object so the dictionary has the shape
        /// shared by other elements.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento.GetVendasProdutosPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    Valor = x.Value.Sum(vendaProduto => vendaProduto.Valor1),
                    Elemento = x.Key
                })
                .ToDictionary(x => x.Elemento, x => (object)x.Valor);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The date restriction is applied inside elemento's grouping, not by this class.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor1),
                    Elemento = x.Key
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ValorTotal);
        }

        /// <summary>
        /// Grouping is done over the caller's collections rather than the database.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor1),
                    Elemento = x.Key
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ValorTotal);
        }

        /// <summary>
        /// Reads Vendas and VendasProduto unfiltered. getPeriodo runs once per joined line, so a
        /// sale with three lines calls it three times. Lines merge when their periods compare
        /// equal, and a period with no sales has no key, not a zero.
        /// </summary>
        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo)
        {
            return (from venda in _virtualDatabase.Vendas
                    join vendaProduto in _virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
                    select new
                    {
                        periodo = getPeriodo(venda.Emissao),
                        vendaProduto
                    })
                   .GroupBy(x => x.periodo, x => x.vendaProduto)
                   .Select(g => new
                   {
                       g.Key,
                       TotalValor = g.Sum(x => x.Valor1)
                   })
                   .ToDictionary(x => x.Key, x => (object)x.TotalValor);
        }

        /// <summary>
        /// Always reads the ForaPeriodo collections, with the same inclusive bounds as the ranged
        /// GetTotal, and offers no option for all sales.
        /// </summary>
        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo,
            DateOnly dataInicial, DateOnly dataFinal)
        {
            return (from venda in _virtualDatabase.VendasForaPeriodo
                    join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo on venda.ID equals vendaProduto.VendaID
                    where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                    select new
                    {
                        periodo = getPeriodo(venda.Emissao),
                        vendaProduto
                    })
                   .GroupBy(x => x.periodo, x => x.vendaProduto)
                   .Select(g => new
                   {
                       g.Key,
                       TotalValor = g.Sum(x => x.Valor1)
                   })
                   .ToDictionary(x => x.Key, x => (object)x.TotalValor);
        }

        /// <summary>
        /// Lines whose VendaID matches no sale in vendas are dropped by the join, and a sale ID
        /// repeated in vendas would count its lines more than once.
        /// </summary>
        public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return (from venda in vendas
                    join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                    select new
                    {
                        periodo = getPeriodo(venda.Emissao),
                        vendaProduto
                    })
                   .GroupBy(x => x.periodo, x => x.vendaProduto)
                   .Select(g => new
                   {
                       g.Key,
                       TotalValor = g.Sum(x => x.Valor1)
                   })
                   .ToDictionary(x => x.Key, x => (object)x.TotalValor);
        }

        public string GetAjudaTotal(double total)
        {
            // The plural name is lowercased with the current culture so it reads naturally inside
            // the sentence.
            return $"Houve {FormatoTotal(total)} em {NomePlural.ToLower()} no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // nomePeriodo is inserted verbatim after "por", so passing "mês" yields "... por mês,
            // em média.".
            return $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por {nomePeriodo}, em média.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            // Uses the same average formatting as the per-period help text, with "cliente" fixed
            // as the unit.
            return $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por cliente, em média.";
        }
    }
}
