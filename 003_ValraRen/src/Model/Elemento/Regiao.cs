/*
 * Answers the analysis queries for the region dimension. It turns the sales held in the shared
 * in-memory database into per-region groups of sales, sale items and clients, into distinct-region
 * counts, and into help sentences. Most queries pick their tables in one of three ways: the
 * default collections; the ForaPeriodo collections, narrowed afterwards by an inclusive Emissao
 * range; or the Todas collections when todasAsVendas is true. Regions link to sales through
 * Venda.RegiaoID, sales link to items through VendaProduto.VendaID, and sales link to clients
 * through Venda.ClienteID, always by inner joins. The short overloads forward with todasAsVendas
 * false, and no state is kept besides the database reference, so calls can come in any order.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;
using ValraRen.Views.Controls;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Tipo = Cyreren.Services.Model.eTipo;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Implements both IElemento and IElementoFiltro. Another element can therefore call its
    /// GetVendasPorEntidade, and it calls another element's GetVendasPorEntidade in
    /// GetTotalPorEntidade.
    /// </summary>
    public class Regiao : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Every query reads this database. It is set once in the constructor, and queries see
        /// whatever the database holds when they run or, for deferred results, when they are
        /// enumerated.
        /// </summary>
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;

        /// <summary>
        /// TipoBanco always returns Tipo.Regiao here, so the empty-string branch is never taken and
        /// both names always come from the database's type descriptions.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";
        /// <summary>
        /// FindResource throws when the key is missing from the application resources, so a running
        /// WPF Application with the region icon and colour defined is required.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeRegioes");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeRegioes");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public Tipo? TipoBanco => Tipo.Regiao;
        public eTipoSelecao TipoElemento => eTipoSelecao.Regiao;
        /// <summary>
        /// Totals are counts of distinct regions, so they show no decimals (N0), while averages
        /// keep two (N2). Both use the current culture's separators, e.g. 1234 becomes "1,234"
        /// under an English culture.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => valor.ToString("N0");
        public Func<double, string> FormatoMedia => (valor) => valor.ToString("N2");
        /// <summary>
        /// The type is int because every total this element produces comes from a Count() call.
        /// </summary>
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDePedido;
        public bool RankingInvertido => false;
        /// <summary>
        /// First throws InvalidOperationException when the database has no type entry whose
        /// TipoColuna is Regiao. Otherwise access follows that entry's Ativo flag.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == Tipo.Regiao).Ativo;
        public string Descricao => "Informação atrelada ao pedido";
        /// <summary>
        /// Sigla reuses the plural description from the database rather than holding its own
        /// abbreviation.
        /// </summary>
        public string Sigla => NomePlural;

        /// <summary>
        /// Only stores the database reference; no query runs at construction.
        /// </summary>
        public Regiao(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Returns the region collection itself, with no filtering by sales: TodasRegioes when
        /// todasAsVendas is true, otherwise Regioes.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            if(!todasAsVendas)
                return _virtualDatabase.Regioes;            
            return _virtualDatabase.TodasRegioes;
        }

        /// <summary>
        /// Counts the regions in the default list whether or not they have sales. The dated
        /// overloads count instead the distinct RegiaoID values found on sales.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.Regioes.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Counts distinct RegiaoID values over sales whose Emissao lies in the inclusive range. No
        /// region table is joined, so an ID with no matching region still counts. Example: sales in
        /// range with RegiaoID 3, 3 and 7 give 2. If dataInicial is after dataFinal, no sale passes
        /// and the total is 0.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Without todasAsVendas, the dated path reads VendasForaPeriodo rather than Vendas, so
            // the caller's range decides which sales count.
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            return vendas
                    .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                    .Select(x => x.RegiaoID)
                    .Distinct()
                    .Count();
        }

        /// <summary>
        /// Counts distinct RegiaoID values in the passed sales list only; an empty list gives 0.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas
                    .Select(x => x.RegiaoID)
                    .Distinct()
                    .Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Joins regions to sales on RegiaoID, joins the result to items on VendaID, then groups by
        /// region. Regions with no matching items are absent from the dictionary, and sales whose
        /// RegiaoID matches no region drop out. Example: region A with sales 10 and 11, each having
        /// two items, maps to four items.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.Regioes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var joinRegiaoVenda = regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });


            // The item table follows the same todasAsVendas switch, so all three tables come from
            // the same family.
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            var joinQuery = joinRegiaoVenda.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.regiao, vendaProduto });

            // GroupBy keys on the region objects from the join, so ToDictionary meets no duplicate
            // key under the same default equality. Each value is a projection over an
            // already-built group.
            return joinQuery
                .GroupBy(a => a.regiao, a => a.vendaProduto)
                .Select(g => new { Regiao = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same shape as the undated overload, but it reads the ForaPeriodo tables and keeps only
        /// rows whose sale Emissao lies in the inclusive range. The sale is carried in the join
        /// result only so this filter can see it.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.RegioesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var joinRegiaoVenda = regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });


            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            var joinQuery = joinRegiaoVenda.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.regiao, a.venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);

            return joinQuery
                .GroupBy(a => a.regiao, a => a.vendaProduto)
                .Select(g => new { Regiao = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.VendasProdutos);
        }

        /// <summary>
        /// Works on the caller's sales and items but always takes regions from TodasRegioes, so any
        /// region a passed sale references can match.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var joinRegiaoVenda = _virtualDatabase.TodasRegioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var joinQuery = joinRegiaoVenda.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.regiao, vendaProduto });

            return joinQuery
                .GroupBy(a => a.regiao, a => a.vendaProduto)
                .Select(g => new { Regiao = g.Key, VendasProdutos = g.Select(x => x)})
                .ToDictionary(x => x.Regiao as Entidade, x => x.VendasProdutos);
        }

        /// <summary>
        /// The options object picks both the sales table and the region table. The code then joins
        /// on RegiaoID and groups sales per region; regions with no sales in that table get no
        /// entry.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            var vendas = options.GetTabelaVendas(_virtualDatabase);

            return options
                .GetTabela<VirtualDatabase.DataModel.Regiao>(_virtualDatabase)
                    .Join(vendas,
                    regiao => regiao.ID,
                    venda => venda.RegiaoID,
                    (regiao, venda) => new { regiao, venda })
                .GroupBy(a => a.regiao, a => a.venda)
                .Select(g => new { Regiao = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        /// <summary>
        /// Groups sales per region over the default tables, or over the Todas tables when
        /// todasAsVendas is true. Each value holds the joined Venda objects themselves.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.Regioes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            return regioes
                    .Join(vendas,
                    regiao => regiao.ID,
                    venda => venda.RegiaoID,
                    (regiao, venda) => new { regiao, venda })
                .GroupBy(a => a.regiao, a => a.venda)
                .Select(g => new { Regiao = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The date filter runs after the join and before grouping. A region whose sales all fall
        /// outside the range therefore gets no entry at all, not an empty sequence.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.RegioesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            return regioes
                    .Join(vendas,
                    regiao => regiao.ID,
                    venda => venda.RegiaoID,
                    (regiao, venda) => new { regiao, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.regiao, a => a.venda)
                .Select(g => new { Regiao = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.Vendas);
        }

        /// <summary>
        /// Regions come from TodasRegioes and sales from the caller, so the caller's list alone
        /// decides which sales are grouped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodasRegioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda })
                .GroupBy(a => a.regiao, a => a.venda)
                .Select(g => new { Regiao = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Maps each region to the clients of its sales through Venda.ClienteID. A client is
        /// yielded once per matching sale, so a client with three sales in one region appears three
        /// times in that region's sequence; distinct counts need a Distinct on the values. Sales
        /// whose client is not in the chosen client table are dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.Regioes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            var joinRegiaoVenda = regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var joinQuery = joinRegiaoVenda
                .Join(
                    clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente }
                );

            return joinQuery
                .GroupBy(a => a.a.regiao, a => a.cliente)
                .Select(g => new { Regiao = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Uses the ForaPeriodo region, sale and client tables, then keeps only rows whose sale
        /// Emissao lies in the inclusive range before grouping.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.RegioesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            var joinRegiaoVenda = regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var joinQuery = joinRegiaoVenda
                .Join(
                    clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente }
                ).Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);

            return joinQuery
                .GroupBy(a => a.a.regiao, a => a.cliente)
                .Select(g => new { Regiao = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.Clientes);
        }

        /// <summary>
        /// Joins the caller's sales against RegioesForaPeriodo and ClientesForaPeriodo, so only
        /// regions and clients present in those tables can appear.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var joinRegiaoVenda = _virtualDatabase.RegioesForaPeriodo
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var joinQuery = joinRegiaoVenda
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente }
                );

            return joinQuery
                .GroupBy(a => a.a.regiao, a => a.cliente)
                .Select(g => new { Regiao = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => x.Regiao as Entidade, x => x.Clientes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// For each entity of another element, counts how many distinct regions its sales touched.
        /// The other element groups the sales, and this class counts distinct RegiaoID values per
        /// group. Example: a client whose sales carry RegiaoID 1, 1 and 4 gets 2. The int is boxed
        /// as object to fit the shared dictionary type.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento
            .GetVendasPorEntidade(todasAsVendas)
            .Select(x => new
            {
                Elemento = x.Key,
                Regioes =   x.Value
                                .Select(venda => venda.RegiaoID)
                                .Distinct()
                                .Count()
            })
            .ToDictionary(x => x.Elemento, x => x.Regioes as object);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same count, with the date range and table choice passed through to the other element's
        /// dated GetVendasPorEntidade.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento
            .GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
            .Select(x => new
            {
                Elemento = x.Key,
                Regioes =   x.Value
                                .Select(venda => venda.RegiaoID)
                                .Distinct()
                                .Count()
            })
            .ToDictionary(x => x.Elemento, x => x.Regioes as object);
        }

        /// <summary>
        /// Same count, over the other element's grouping of the caller's sales and items.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento
            .GetVendasPorEntidade(vendas, vendasProdutos)
            .Select(x => new
            {
                Elemento = x.Key,
                Regioes =   x.Value
                                .Select(venda => venda.RegiaoID)
                                .Distinct()
                                .Count()
            })
            .ToDictionary(x => x.Elemento, x => x.Regioes as object);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Returns a deferred sequence of (region, item) pairs from the two joins, without
        /// grouping. It runs again on each enumeration against the database contents at that
        /// moment, and a region appears once per item.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.Regioes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var joinRegiaoVenda = regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            return joinRegiaoVenda
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => ((Entidade)a.regiao, vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The anonymous step keeps the sale so the inclusive Emissao filter can run after the item
        /// join. The final Select then drops the sale to match the tuple shape.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.RegioesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var joinRegiaoVenda = regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            return joinRegiaoVenda
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new
                    {
                        regiao = (Entidade)a.regiao,
                        venda = a.venda,
                        vendaProduto
                    })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => (a.regiao, a.vendaProduto));
        }

        /// <summary>
        /// Pairs the caller's sales and items with regions taken from RegioesForaPeriodo only.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var joinRegiaoVenda = _virtualDatabase.RegioesForaPeriodo
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            return joinRegiaoVenda
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => ((Entidade)a.regiao, vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        /// <summary>
        /// Grouping by the anonymous (region, client) key collapses repeated sales into one pair,
        /// because anonymous-type keys compare by their members' Equals. Each region-client
        /// combination is thus yielded once. Example: client X with three sales in region A yields
        /// a single (A, X).
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.Regioes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            var joinRegiaoVenda = regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var joinQuery = joinRegiaoVenda
                .Join(
                    clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente }
                ).GroupBy(a => new { regiao = (Entidade)a.a.regiao, a.cliente }, a => a.a.venda);

            return joinQuery.Select(g => (g.Key.regiao, g.Key.cliente));
        }

        /// <summary>
        /// Same distinct pairs over the caller's sales, joined to the default Regioes and Clientes
        /// tables.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var joinRegiaoVenda = _virtualDatabase.Regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var joinQuery = joinRegiaoVenda
                .Join(
                    _virtualDatabase.Clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente }
                ).GroupBy(a => new { regiao = (Entidade)a.a.regiao, a.cliente }, a => a.a.venda);

            return joinQuery.Select(g => (g.Key.regiao, g.Key.cliente));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// This overload does not group, so a client appears once per sale in range. Two sales by X
        /// in region A yield (A, X) twice.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var regioes = todasAsVendas ? _virtualDatabase.TodasRegioes : _virtualDatabase.RegioesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            var joinRegiaoVenda = regioes
                .Join(vendas,
                regiao => regiao.ID,
                venda => venda.RegiaoID,
                (regiao, venda) => new { regiao, venda });

            var joinQuery = joinRegiaoVenda
                .Join(
                    clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente }
                )
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);

            return joinQuery.Select(a => ((Entidade)a.a.regiao, a.cliente));
        }

        /// <summary>
        /// Groups the default sales by the period getPeriodo returns for each Emissao and counts
        /// distinct RegiaoID values per period. Example: three sales in one period with RegiaoID 2,
        /// 5 and 2 give 2. Periods without sales get no entry, and dates in the same period must
        /// produce equal Periodo keys or each will form its own group.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas
                .GroupBy(
                    venda => getPeriodo(venda.Emissao),
                    venda => venda.RegiaoID
                )
                .Select(g => new { Periodo = g.Key, Regioes = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => x.Regioes as object);
        }

        /// <summary>
        /// Filters VendasForaPeriodo by the inclusive range first, so only periods holding in-range
        /// sales appear.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return _virtualDatabase.VendasForaPeriodo
                .Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
                .GroupBy(
                        venda => getPeriodo(venda.Emissao),
                    venda => venda.RegiaoID
                )
                .Select(g => new { Periodo = g.Key, Regioes = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => x.Regioes as object);
        }

        /// <summary>
        /// Same per-period distinct-region count over the caller's sales list.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas
                .GroupBy(
                    venda => getPeriodo(venda.Emissao),
                    venda => venda.RegiaoID
                )
                .Select(g => new { Periodo = g.Key, Regioes = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => x.Regioes as object);
        }

        /// <summary>
        /// Singular is chosen only when total is exactly 1, so 0 and fractional values read as
        /// plural: 1 gives the singular name, 3 the plural. The name is lowercased to sit inside
        /// the sentence.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            var nome = total != 1 ? NomePlural : NomeSingular;
            return $"Houve vendas em {FormatoTotal(total)} {nome.ToLower()} no período.";
        }

        /// <summary>
        /// Uses the two-decimal format because the value is an average, so 1.5 prints as "1.50".
        /// Since the double is compared with 1, only an exact 1 picks the singular.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            var nome = total != 1 ? NomePlural : NomeSingular;
            return $"Há vendas para {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// Average number of regions bought from per client, in the same N2 format and with the
        /// same singular rule.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            var nome = total != 1 ? NomePlural : NomeSingular;
            return $"Cada cliente compra, em média, de {FormatoMedia(total)} {nome.ToLower()}";
        }
    }
}
