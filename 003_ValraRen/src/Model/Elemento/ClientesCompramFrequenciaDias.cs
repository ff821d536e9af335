/*
 * Computes a customer-frequency KPI: the average number of days between one customer's purchases.
 * Every figure comes from Services.CalculadoraKPI.FrequenciaCompraMediaClientesEmDias, fed with
 * the whole virtual database, a date range of it, or a given sale list. Per-entity breakdowns
 * first let the IElementoFiltro group sales by entity, then run the same calculation on each
 * group. The database is captured at construction and shared by the database and date-range
 * overloads, while the per-period methods return null and two help-text methods return an empty
 * string.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class ClientesCompramFrequenciaDias : IElemento, IElementoNumerico
    {
        /// <summary>
        /// Read only by the GetTotal overloads that take no sale list; the list-based and
        /// per-entity overloads never use it.
        /// </summary>
        private readonly Database _virtualDatabase;

        public eTipoSelecao TipoElemento => eTipoSelecao.FrequenciaCompraClienteDia;

        public global::Cyreren.Services.Model.eTipo? TipoBanco => null;

        public string NomeSingular => "Clientes compram a cada (em dias)";
        public string NomePlural => "Clientes compram a cada (em dias)";
        public string Sigla => "Frequência";
        /// <summary>
        /// FindResource throws when the key is absent from the application resources, and
        /// Application.Current must already exist when this is read.
        /// </summary>
        public ImageSource Icone => (ImageSource)System.Windows.Application.Current.FindResource("IconeClientesCompramACadaDias");
        public SolidColorBrush Cor => (SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeClientesCompramACadaDias");

        public bool PermiteHistorico => false;
        public bool PermiteFiltroDados => false;

        /// <summary>
        /// N1 formats with one decimal in the current culture, so 12.345 shows as 12.3 under an
        /// English culture.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N1}", valor);
        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N1}", valor);

        public Type Type => typeof(double);

        /// <summary>
        /// The value counts days between purchases, so a smaller figure means customers buy more
        /// often.
        /// </summary>
        public bool RankingInvertido => true;

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public bool PossuiAcesso => true;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIClientes;

        public string Descricao => "De quantos em quantos dias, em média, um cliente realiza uma compra";

        public ClientesCompramFrequenciaDias(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public double GetTotal()
        {
            return (double)Services.CalculadoraKPI.FrequenciaCompraMediaClientesEmDias(_virtualDatabase);
        }
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return (double)Services.CalculadoraKPI.FrequenciaCompraMediaClientesEmDias(_virtualDatabase, dataInicial, dataFinal, todasAsVendas);
        }

        /// <summary>
        /// Works only from the given sales, without touching the database.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return (double)Services.CalculadoraKPI.FrequenciaCompraMediaClientesEmDias(vendas);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // Each entity's sale group is reduced to one frequency value and boxed as object to
            // match the dictionary's value type; ToDictionary throws ArgumentException if two
            // groups share the same entity key.
            return elemento
                .GetVendasPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    FrequenciaCompraClienteDias = Services.CalculadoraKPI.FrequenciaCompraMediaClientesEmDias(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => x.FrequenciaCompraClienteDias as object);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Same reduction as the undated overload, with the grouping limited to the dates the
            // filter applies for dataInicial to dataFinal.
            return elemento
                .GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    FrequenciaCompraClienteDias = Services.CalculadoraKPI.FrequenciaCompraMediaClientesEmDias(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => x.FrequenciaCompraClienteDias as object);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Groups the supplied sales instead of reading the database, then applies the same
            // per-group calculation.
            return elemento
                .GetVendasPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    Elemento = x.Key,
                    FrequenciaCompraClienteDias = Services.CalculadoraKPI.FrequenciaCompraMediaClientesEmDias(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => x.FrequenciaCompraClienteDias as object);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // No per-period breakdown is built, so callers receive null from this and both other
            // GetTotalPorPeriodo overloads.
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
            // The check uses the raw total, not the rounded text: 1.0 gives "dia", but 1.04 prints
            // as "1.0 dias" because it is not exactly 1.
            var unidade = total != 1 ? "dias" : "dia";

            return $"Clientes fizeram, em média, uma compra a cada {FormatoMedia(total)} {unidade}.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // Produces empty text for any input, as does GetAjudaMediaPorCliente below.
            return "";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }
    }
}
