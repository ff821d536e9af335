using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Implements both IElemento and IElementoFiltro, so another element can ask it for clients
    /// grouped by city, and GetTotalPorEntidade can ask another IElementoFiltro for clients grouped
    /// by that element's entities.
    /// </summary>
    public class Cidade : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Readonly and set once in the constructor; every query reads its collections from here,
        /// so results follow the database's contents at the moment a query runs.
        /// </summary>
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
        /// <summary>
        /// TipoBanco is always eTipo.Cidade in this class, so the empty-string branch is never
        /// taken here and the text always comes from the database's type descriptions.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";
        /// <summary>
        /// WPF FindResource throws when the key is not found in the application's resources, and
        /// the cast requires the resource to be an ImageSource; Cor below behaves the same way with
        /// a SolidColorBrush.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeCidades");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeCidades");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public eTipo? TipoBanco => eTipo.Cidade;
        public Views.Controls.PopupSelecao.eTipoSelecao TipoElemento => Views.Controls.PopupSelecao.eTipoSelecao.Cidade;
        /// <summary>
        /// N0 rounds to a whole number using the current culture's group separator; for example,
        /// 1234.6 becomes 1,235 under an English culture. FormatoMedia keeps two decimals, so 2.5
        /// shows as 2.50.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => $"{valor:N0}";
        public Func<double, string> FormatoMedia => valor => $"{valor:N2}";

        public Type Type => typeof(int);
        public bool RankingInvertido { get { return false; } }
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeCliente;

        public bool PossuiAcesso => true;
        public string Descricao => "Cidade em que ocorre a venda";
        public string Sigla => NomePlural;

        /// <summary>
        /// The database is stored as given without a null check, so a null argument only surfaces
        /// when a member first dereferences it.
        /// </summary>
        public Cidade(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// The flag picks TodasCidades over Cidades. The explicit cast relies on the city model
        /// type being an Entidade, which the dictionary keys elsewhere also assume.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return (IEnumerable<Entidade>)(!todasAsVendas ? _virtualDatabase.Cidades : _virtualDatabase.TodasCidades);
        }

        /// <summary>
        /// Counts the Cidades collection directly, with no sale or date test, so this total does
        /// not depend on any join with clients or sales.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.Cidades.Count();
        }
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Counts distinct cities among clients with at least one sale whose Emissao lies in the
        /// inclusive range. For example, with clients A and B in city 1 and C in city 2, if only A
        /// and B have sales in range, the projected CidadeIDs are 1, 1 (plus one more per extra
        /// sale), Distinct leaves one value, and the result is 1.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Without the flag the ForaPeriodo collections are read, and the date test below is
            // applied on top of whatever they hold.
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            return clientes
                .Join(vendas, cliente => cliente.ID, venda => venda.ClienteID, (cliente, venda) => new
                {
                    cliente,
                    venda,
                })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.cliente.CidadeID)
                .Distinct()
                .Count();

        }

        /// <summary>
        /// Counts distinct cities of the clients behind the given sales, looking clients up in
        /// ClientesForaPeriodo. A sale whose ClienteID has no match there is dropped by the inner
        /// join, and an empty list gives 0.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return
                vendas
                .Join(_virtualDatabase.ClientesForaPeriodo, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new { venda, cliente.CidadeID })
                .Select(a => a.CidadeID)
                .Distinct()
                .Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            // The overloads without arguments here and below pass false, so they read the plain
            // (non-Todas) collections.
            return GetVendasProdutosPorEntidade(false);
        }
        /// <summary>
        /// Builds a map from each city to its sale items by chaining the three joins and grouping
        /// items by the city object. A city with no items is absent rather than mapped to an empty
        /// sequence. Each value is a deferred projection over a grouping that was already built
        /// when ToDictionary ran, so reading it does not run the joins again.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.Cidades : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            IEnumerable<VendaProduto> vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })
                .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a.cidade, a.cliente, a.venda, vendaProduto })

                .GroupBy(a => a.cidade, vp => vp.vendaProduto)
                .Select(g => new { Cidade = g.Key, VendasProdutos = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same chain as the flag overload, but it reads the ForaPeriodo collections (or the full
        /// ones when the flag is set) and keeps only rows whose sale Emissao lies in the inclusive
        /// range, so a sale issued on dataFinal itself is included.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {

            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.CidadesForaPeriodo : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            IEnumerable<VendaProduto> vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })
                .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a.cidade, a.cliente, a.venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.cidade, vp => vp.vendaProduto)
                .Select(g => new { Cidade = g.Key, VendasProdutos = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.VendasProdutos);
        }

        /// <summary>
        /// Joins the caller's sales and items against the full city and client collections. Only
        /// sales in the given sequence, and items whose VendaID matches one of them, reach the
        /// groups.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return
                _virtualDatabase.TodasCidades
                .Join(_virtualDatabase.TodosClientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })
                .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a.cidade, a.cliente, a.venda, vendaProduto })

                .GroupBy(a => a.cidade, vp => vp.vendaProduto)
                .Select(g => new { Cidade = g.Key, VendasProdutos = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }
        /// <summary>
        /// The table choice is left to options, which supplies the sales, cities and clients. The
        /// joins then map each city to the sales of its clients, and cities without sales are
        /// omitted.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            IEnumerable<Venda> vendas = options.GetTabelaVendas(_virtualDatabase);
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = options.GetTabela<VirtualDatabase.DataModel.Cidade>(_virtualDatabase);
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = options.GetTabela<VirtualDatabase.DataModel.Cliente>(_virtualDatabase);

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })

                .GroupBy(a => a.cidade, a => a.venda)
                .Select(g => new { Cidade = g.Key, Vendas = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.Cidades : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })

                .GroupBy(a => a.cidade, a => a.venda)
                .Select(g => new { Cidade = g.Key, Vendas = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Applies the inclusive Emissao range after the joins, so a city whose clients have no
        /// sale in the range drops out of the dictionary.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.CidadesForaPeriodo : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)

                .GroupBy(a => a.cidade, a => a.venda)
                .Select(g => new { Cidade = g.Key, Vendas = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.Vendas);
        }

        /// <summary>
        /// Like the options overload, but over the caller's sales, matched against all cities and
        /// all clients.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return
                _virtualDatabase.TodasCidades
                .Join(_virtualDatabase.TodosClientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })

                .GroupBy(a => a.cidade, a => a.venda)
                .Select(g => new { Cidade = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Cidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }
        /// <summary>
        /// Maps each city to its clients with no sale involved, so a client without sales still
        /// appears under its city; cities with no clients are left out.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.Cidades : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })

                .GroupBy(a => a.cidade, c => c.cliente)
                .Select(g => new { Cidade = g.Key, Clientes = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Because sales are joined before grouping, a client appears once per sale in range: a
        /// client with three such sales is listed three times under its city. Callers that
        /// deduplicate, as GetTotalPorEntidade does on CidadeID, are unaffected by these repeats.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.CidadesForaPeriodo : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)

                .GroupBy(a => a.cidade, c => c.cliente)
                .Select(g => new { Cidade = g.Key, Clientes = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.Clientes);
        }

        /// <summary>
        /// Keeps only clients with a sale in the given sequence, taking cities and clients from the
        /// ForaPeriodo collections. As in the dated overload, a client repeats once per matching
        /// sale.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return
                _virtualDatabase.CidadesForaPeriodo
                .Join(_virtualDatabase.ClientesForaPeriodo, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })

                .GroupBy(a => a.cidade, c => c.cliente)
                .Select(g => new { Cidade = g.Key, Clientes = g.Select(x => x) })

                .ToDictionary(x => (Entidade)x.Cidade, x => x.Clientes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }
        /// <summary>
        /// Reverses the roles: it asks another filter element for its clients grouped by that
        /// element's entities, then counts the distinct cities of those clients. For example, if
        /// key X maps to clients in cities 4, 4 and 7, its value is a boxed 2. The count is boxed
        /// as object to fit the shared dictionary type.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return
                elemento.GetClientesPorEntidade(todasAsVendas)

                .Select(x => new { x.Key, Cidades = x.Value.Select(venda => venda.CidadeID).Distinct().Count() })

                .ToDictionary(x => x.Key, x => (object)x.Cidades);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Same count over the other element's clients for the date range; if that element lists a
        /// client once per sale, deduplicating CidadeID keeps the count unchanged.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return
                elemento.GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas)

                .Select(x => new { x.Key, Cidades = x.Value.Select(venda => venda.CidadeID).Distinct().Count() })

                .ToDictionary(x => x.Key, x => (object)x.Cidades);
        }

        /// <summary>
        /// Passes the caller's sales and items through to the other element, so that element's
        /// overload decides which clients are considered.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return
                elemento.GetClientesPorEntidade(vendas, vendasProdutos)

                .Select(x => new { x.Key, Cidades = x.Value.Select(venda => venda.CidadeID).Distinct().Count() })

                .ToDictionary(x => x.Key, x => (object)x.Cidades);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }
        /// <summary>
        /// Returns a flat, deferred sequence of (city, item) pairs, one per joined sale item,
        /// instead of grouping. The joins run each time the result is enumerated, over the
        /// collections chosen when this method was called.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.Cidades : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            IEnumerable<VendaProduto> vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })
                .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => ((Entidade)a.cidade, vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Builds the full four-part row before filtering because the Emissao test needs the sale;
        /// the final Select then drops the client and the sale from the tuple.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.CidadesForaPeriodo : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            IEnumerable<VendaProduto> vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })
                .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a.cidade, a.cliente, a.venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)

                .Select(a => ((Entidade)a.cidade, a.vendaProduto));
        }

        /// <summary>
        /// Uses the ForaPeriodo cities and clients with the caller's sales and items. A pair is
        /// produced only when the item's sale is in vendas and that sale's client is found in
        /// ClientesForaPeriodo.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return
                _virtualDatabase.CidadesForaPeriodo
                .Join(_virtualDatabase.ClientesForaPeriodo, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })
                .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cidade, a.cliente, venda })
                .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => ((Entidade)a.cidade, vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }
        /// <summary>
        /// Yields one pair per client under its city, with no sale filter; the sequence is deferred
        /// like the other query methods.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.Cidades : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => ((Entidade)cidade, cliente));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// First materializes the distinct IDs of clients with a sale in the inclusive range, then
        /// keeps only the city-client pairs whose client is in that array. Because the IDs are
        /// distinct, having several sales does not repeat a client, unlike GetClientesPorEntidade
        /// over dates. The array is built eagerly when the method is called, while the final join
        /// stays deferred.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            int[] clientesIds =
                (!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas)
                .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                .Select(x => x.ClienteID)
                .Distinct()
                .ToArray();

            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas ? _virtualDatabase.CidadesForaPeriodo : _virtualDatabase.TodasCidades;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;

            return
                cidades
                .Join(clientes, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })

                .Join(clientesIds, a => a.cliente.ID, clienteID => clienteID, (a, clienteID) => ((Entidade)a.cidade, a.cliente));
        }

        /// <summary>
        /// Same distinct-ID approach, using the caller's sales with no date test; an empty sales
        /// sequence yields no pairs.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            int[] clientesIds =
                vendas
                .Select(x => x.ClienteID)
                .Distinct()
                .ToArray();

            return
                _virtualDatabase.CidadesForaPeriodo
                .Join(_virtualDatabase.ClientesForaPeriodo, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente })

                .Join(clientesIds, a => a.cliente.ID, clienteID => clienteID, (a, clienteID) => ((Entidade)a.cidade, a.cliente));
        }

        /// <summary>
        /// Groups each sale's client CidadeID by the period that getPeriodo assigns to its Emissao,
        /// then counts distinct cities per period. For example, if two sales in one period come
        /// from city 1 and one comes from city 2, that period maps to 2. Periods without sales are
        /// absent, and two dates share a bucket only if the Periodo values returned for them
        /// compare equal.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return
                _virtualDatabase.Vendas
                .Join(_virtualDatabase.Clientes, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new { venda, cliente })
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.cliente.CidadeID)


                .Select(g => new { Periodo = g.Key, Cidades = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Cidades);
        }

        /// <summary>
        /// Filters to the inclusive range before grouping, so getPeriodo is only called for sales
        /// in range, drawn from the ForaPeriodo sales and clients.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return
                _virtualDatabase.VendasForaPeriodo
                .Join(_virtualDatabase.ClientesForaPeriodo, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new { venda, cliente })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(
                    a => getPeriodo(a.venda.Emissao),
                    a => a.cliente.CidadeID)


                .Select(g => new { Periodo = g.Key, Cidades = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Cidades);
        }

        /// <summary>
        /// Buckets the caller's sales by period and resolves each sale's city through
        /// ClientesForaPeriodo; a sale whose client is not found there is dropped.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return
                vendas
                .Join(_virtualDatabase.ClientesForaPeriodo, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new { venda, cliente })
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.cliente.CidadeID)


                .Select(g => new { Periodo = g.Key, Cidades = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Cidades);
        }
        /// <summary>
        /// Picks the singular name only when total is exactly 1, so 0 reads in the plural. The
        /// number is formatted with FormatoTotal and the name is lowercased to fit inside the
        /// sentence.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            string nome = total != 1 ? NomePlural : NomeSingular;

            return $"Houve vendas em {FormatoTotal(total)} {nome.ToLower()} no período.";
        }
        /// <summary>
        /// Uses the same exact-1 test but formats with FormatoMedia, so an average of exactly 1
        /// prints with two decimals next to the singular name; nomePeriodo is inserted as given.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            string nome = total != 1 ? NomePlural : NomeSingular;

            return $"Há vendas em {FormatoMedia(total)} {nome.ToLower()} diferentes por {nomePeriodo}, em média.";
        }
        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }
    }
}
