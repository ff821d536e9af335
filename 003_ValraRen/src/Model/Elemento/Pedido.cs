using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class Pedido : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Sole data source, set once in the constructor and only read afterwards; every query
        /// below draws its sales, sale lines and clients from it.
        /// </summary>
        private readonly Database _virtualDatabase;

        /// <summary>
        /// TipoBanco is fixed to eTipo.NF, so the label always comes from the database's
        /// description for that type.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// Looked up on each access from the running application's resources, so
        /// Application.Current must exist and the key must be defined, or FindResource throws.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconePedidos");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconePedidos");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;

        public eTipo? TipoBanco => eTipo.NF;
        public eTipoSelecao TipoElemento => eTipoSelecao.Pedido;

        /// <summary>
        /// Totals are whole counts, so N0 formats them with no decimals and with the current
        /// culture's group separator, for example 1234 becomes "1,234" under en-US.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => $"{valor:N0}";
        /// <summary>
        /// Averages keep two decimals: 2.5 formats as "2.50".
        /// </summary>
        public Func<double, string> FormatoMedia => valor => $"{valor:N2}";
        /// <summary>
        /// Matches the integer counts the totals hold, even though the totals are passed around as
        /// double.
        /// </summary>
        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Pedido;

        public bool RankingInvertido => false;
        public bool PossuiAcesso { get; } = true;
        public string Descricao => "Pedido de venda";
        /// <summary>
        /// The short label reuses the plural type description.
        /// </summary>
        public string Sigla => NomePlural;

        public Pedido(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// The entity list is the sales themselves, with no date filter applied.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            if (!todasAsVendas)
                return _virtualDatabase.Vendas;

            return _virtualDatabase.TodasVendas;
        }

        /// <summary>
        /// Counts every sale in the default collection, with no date limit.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.Vendas.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Both ends are inclusive: with range 2024-01-01 to 2024-01-31, sales issued on the 1st
        /// and on the 31st are both counted. The non-full branch reads VendasForaPeriodo rather
        /// than Vendas, so the range here decides which sales count.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            
            return vendas.Count(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal);
        }

        /// <summary>
        /// The total is the number of sales in the supplied list.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.Count;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Inner join on sale ID, then grouped by sale, so each sale with at least one line maps to
        /// its lines and a sale with no lines gets no key at all. The keys are the distinct group
        /// keys, so ToDictionary sees each sale once.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            return (from venda in vendas
                    join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                    group vendaProduto by venda into g
                    select new
                    {
                        Venda = g.Key,
                        VendasProdutos = g.Select(x => x)
                    }
                    ).ToDictionary(x => x.Venda as Entidade, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same shape as the undated version, but it joins the ForaPeriodo collections and drops
        /// pairs whose sale falls outside the inclusive Emissao range before grouping.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            return (from venda in vendas
                    join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                    where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                    group vendaProduto by venda into g
                    select new
                    {
                        Venda = g.Key,
                        VendasProdutos = g.Select(x => x)
                    }
                    ).ToDictionary(x => x.Venda as Entidade, x => x.VendasProdutos);
        }

        /// <summary>
        /// Groups the caller's sales and lines the same way; the results depend only on the two
        /// arguments and not on the Database.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return (from venda in vendas
                    join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                    group vendaProduto by venda into g
                    select new
                    {
                        Venda = g.Key,
                        VendasProdutos = g.Select(x => x)
                    }
                    ).ToDictionary(x => x.Venda as Entidade, x => x.VendasProdutos);
        }

        /// <summary>
        /// The options object picks the sales table from the Database; each sale becomes a key
        /// mapped to a one-item sequence holding itself.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            return options.GetTabelaVendas(_virtualDatabase).ToDictionary(x => x as Entidade, x => new[] { x }.AsEnumerable());
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        /// <summary>
        /// Every sale maps to itself alone, so counting a value always yields 1. ToDictionary
        /// throws ArgumentException if the same sale, by Entidade equality, appears twice in the
        /// source.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            return vendas.ToDictionary(x => x as Entidade, x => new[] { x }.AsEnumerable());
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            // The inclusive date filter runs before the dictionary is built, so sales outside the
            // range never become keys.
            return vendas.Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal).ToDictionary(x => x as Entidade, x => new[] { x }.AsEnumerable());
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Keys come only from the sales argument.
            return vendas.ToDictionary(x => x as Entidade, x => new[] { x }.AsEnumerable());
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Joins each sale to its client by ClienteID; a sale whose ClienteID matches no client in
        /// the chosen collection is left out of the result.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            return (from venda in vendas
                    join cliente in clientes on venda.ClienteID equals cliente.ID
                    group cliente by venda into g
                    select new
                    {
                        Venda = g.Key,
                        Clientes = g.Select(x => x)
                    }
                    ).ToDictionary(x => x.Venda as Entidade, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Like the undated version, but the clients come from ClientesForaPeriodo unless
        /// todasAsVendas is set, and only sales issued within the inclusive range are kept.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            return (from venda in vendas
                    join cliente in clientes on venda.ClienteID equals cliente.ID
                    where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                    group cliente by venda into g
                    select new
                    {
                        Venda = g.Key,
                        Clientes = g.Select(x => x)
                    }
                    ).ToDictionary(x => x.Venda as Entidade, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // The client side of this join always reads ClientesForaPeriodo, whatever the sales
            // argument holds.
            return (from venda in vendas
                    join cliente in _virtualDatabase.ClientesForaPeriodo on venda.ClienteID equals cliente.ID
                    group cliente by venda into g
                    select new
                    {
                        Venda = g.Key,
                        Clientes = g.Select(x => x)
                    }
                    ).ToDictionary(x => x.Venda as Entidade, x => x.Clientes);
        }

        /// <summary>
        /// Delegates to the full-flag overload with false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // Asks the other element how it groups sales into its own entities and counts the
            // sales in each group. If that element maps one client to three sales, the client's
            // value is 3, boxed as object.
            return elemento.GetVendasPorEntidade(todasAsVendas).Select(x => new { x.Key, Pedidos = x.Value.Count() }).ToDictionary(x => x.Key, x => x.Pedidos as object);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Same counting, with the other element applying the inclusive date range and
            // collection choice.
            return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x => new { x.Key, Pedidos = x.Value.Count() }).ToDictionary(x => x.Key, x => x.Pedidos as object);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Counts per entity over the caller's sales, grouped by the other element.
            return elemento.GetVendasPorEntidade(vendas, vendasProdutos).Select(x => new { x.Key, Pedidos = x.Value.Count() }).ToDictionary(x => x.Key, x => x.Pedidos as object);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Yields one pair per sale line, so a sale with four lines appears four times. The LINQ
        /// query is deferred and runs each time it is enumerated, against the collections as they
        /// are then.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var vendaProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            return (from venda in vendas
                    join vp in vendaProduto on venda.ID equals vp.VendaID
                    select (venda as Entidade, vp));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Filters to the inclusive date range, then projects the anonymous pairs into named tuples
        /// with the sale cast to Entidade.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            return (from venda in vendas
                    join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                    where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                    select new { venda, vendaProduto })
                    .Select(a => ((Entidade)a.venda, a.vendaProduto));
        }

        /// <summary>
        /// Pairs the caller's sales with the caller's lines by sale ID; sales without lines are
        /// omitted.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return (from venda in vendas
                    join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                    select (venda as Entidade, vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        /// <summary>
        /// The client collection follows the same flag as the sales, so full sales are joined only
        /// against the full client list.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            return (from venda in vendas
                    join cliente in (todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes) on venda.ClienteID equals cliente.ID
                    select (venda as Entidade, cliente));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// One pair per sale within the inclusive range whose client exists in the chosen
        /// collection.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            return (from venda in vendas
                    join cliente in clientes on venda.ClienteID equals cliente.ID
                    where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                    select new { venda, cliente })
                   .Select(a => ((Entidade)a.venda, a.cliente));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Clients here always come from ClientesForaPeriodo; the sales come from the argument.
            return (from venda in vendas
                    join cliente in _virtualDatabase.ClientesForaPeriodo on venda.ClienteID equals cliente.ID
                    select (venda as Entidade, cliente));
        }

        /// <summary>
        /// Buckets the default sales by the period the caller maps each issue date to, and counts
        /// each bucket. With a month mapping, sales issued on Jan 3 and Jan 20 fall into one key
        /// with value 2. Periods with no sales get no key.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return (from venda in _virtualDatabase.Vendas
                    group venda.ID by getPeriodo(venda.Emissao) into g
                    select new
                    {
                        g.Key,
                        Pedidos = g.Count()
                    })
                    .ToDictionary(x => x.Key, x => x.Pedidos as object);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // The date filter runs before bucketing, so a period only partly inside the range
            // counts only its in-range sales.
            return (from venda in _virtualDatabase.VendasForaPeriodo
                    where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                    group venda.ID by getPeriodo(venda.Emissao) into g
                    select new
                    {
                        g.Key,
                        Pedidos = g.Count()
                    })
                    .ToDictionary(x => x.Key, x => x.Pedidos as object);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Buckets the supplied sales only; the line list plays no part in the count.
            return (from venda in vendas
                    group venda.ID by getPeriodo(venda.Emissao) into g
                    select new
                    {
                        g.Key,
                        Pedidos = g.Count()
                    }
                    ).ToDictionary(x => x.Key, x => x.Pedidos as object);
        }

        /// <summary>
        /// Chooses singular only when the total is exactly 1, so 0 and 2 both take the plural form;
        /// the name is lowercased to fit mid-sentence.
        /// </summary>
        public string GetAjudaTotal(double total) => $"Foram feitos {FormatoTotal(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} no período.";

        /// <summary>
        /// The nomePeriodo text is inserted as given, so callers supply it already in the form the
        /// sentence needs.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"São feitos, em média, {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} por {nomePeriodo}.";

        /// <summary>
        /// Same singular and plural rule as the other help texts, written with the condition
        /// reversed: any value other than exactly 1 gives the plural.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            return $"Cada cliente faz, em média, {FormatoMedia(total)} {(total != 1 ? NomePlural : NomeSingular).ToLower()}";
        }
    }
}
