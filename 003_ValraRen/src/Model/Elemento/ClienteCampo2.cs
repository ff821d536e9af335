/*
 * Answers sales and customer queries grouped by the second customer field (Campo2) for one report
 * element, reading every table from the shared in-memory Database passed to the constructor.
 * Nearly every query has three entry forms: a flag choosing between two sets of collections, a
 * flag plus an inclusive emission-date range, or caller-supplied sales lists. The shorter
 * overloads pass false to the longer ones. Each query links ClienteCampo2 rows to clients by
 * Campo2ID, then to sales by ClienteID and to sale items by VendaID, using inner joins. It then
 * groups the matches, counts them or returns them unevaluated.
 */
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using Cyreren.Helpers.Datas;
using ValraRen.Views.Controls.PopupSelecao;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Element whose totals count distinct Campo2 values reached through customers. The help texts
    /// use the names the database gives the ClienteCampo2 type.
    /// </summary>
    public class ClienteCampo2 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Every query and name lookup reads from this instance, so results change with whatever
        /// the database holds at call time.
        /// </summary>
        private readonly Database _virtualDatabase;

        /// <summary>
        /// The name comes from the database's description for the fixed ClienteCampo2 type.
        /// TipoBanco is never null here, so the empty-string branch is not taken.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

        public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// FindResource throws if the key is missing from the application resources. The cast
        /// assumes the resource is an ImageSource.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeCampoCliente2");

        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeCampoCliente2");
        public bool PermiteHistorico => true;

        public bool PermiteFiltroDados => true;

        /// <summary>
        /// Always eTipo.ClienteCampo2. This fixed value is what makes NomeSingular and NomePlural
        /// always consult the database.
        /// </summary>
        public eTipo? TipoBanco => eTipo.ClienteCampo2;

        public eTipoSelecao TipoElemento => eTipoSelecao.ClienteCampo2;

        /// <summary>
        /// Totals are formatted with no decimals and the current culture's group separator. For
        /// example 1234 becomes "1,234" under an en-US culture, and 3.6 rounds to "4".
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);

        /// <summary>
        /// Averages keep two decimals, so 2.345 is shown as about "2.35" depending on the culture's
        /// rounding and separator.
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);

        public System.Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeCliente;

        /// <summary>
        /// Reads the Ativo flag of the first type entry whose column is ClienteCampo2. First throws
        /// InvalidOperationException when the database holds no such entry.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ClienteCampo2).Ativo;

        public bool RankingInvertido => false;

        public string Descricao => "Informação atrelada ao cliente";

        /// <summary>
        /// The abbreviation is just the plural name, so it is empty whenever that name is.
        /// </summary>
        public string Sigla => NomePlural;

        public ClienteCampo2(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas
                ? _virtualDatabase.TodosClientesCampos2
                : _virtualDatabase.ClientesCampos2;
        }

        /// <summary>
        /// Counts the rows of ClientesCampos2 directly, without looking at any sales.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.ClientesCampos2.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Counts distinct Campo2ID values among clients who have at least one sale with Emissao
        /// inside the inclusive range.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            // Example: clients A and B have Campo2ID 5 and client C has 7, with sales on days 3,
            // 10 and 40. A range of days 1 to 31 keeps A and B, giving IDs 5, 5 and a total of 1.
            // A client with no sale, or with sales only outside the range, adds nothing. If
            // dataInicial is after dataFinal, the total is 0.
            return clientes
                .Join(
                    vendas,
                    cliente => cliente.ID,
                    venda => venda.ClienteID,
                    (cliente, venda) => new { cliente, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.cliente.Campo2ID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// Counts distinct Campo2ID values of the clients behind the given sales, matched against
        /// ClientesForaPeriodo. Sales whose ClienteID has no client there are dropped by the inner
        /// join. An empty list gives 0. The items list is not read.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => cliente.Campo2ID
                )
                .Distinct()
                .Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Maps each ClienteCampo2 row to the sale items of all its clients' sales. Rows with no
        /// client, sale or item do not appear as keys at all, so missing keys mean no items rather
        /// than zero.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2 : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            // The join chain is ClienteCampo2.ID to Cliente.Campo2ID, then Cliente.ID to
            // Venda.ClienteID, then Venda.ID to VendaProduto.VendaID. GroupBy yields one group per
            // ClienteCampo2 object, so ToDictionary never sees a repeated key. Each value is a
            // projection over its group's items.
            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo2, a.cliente, a.venda, vendaProduto }
                )
                .GroupBy(a => a.clienteCampo2, a => a.vendaProduto)
                .Select(g => new { ClienteCampo2 = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same grouping as the flag-only overload, but only items whose parent sale has Emissao
        /// between dataInicial and dataFinal inclusive are kept. The date filter runs after the
        /// joins because Emissao lives on the sale.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Here false selects the ForaPeriodo collections rather than the plain ones used by
            // the undated overload.
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2ForaPeriodo : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo2, a.cliente, a.venda, vendaProduto }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.clienteCampo2, a => a.vendaProduto)
                .Select(g => new { ClienteCampo2 = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosClientesCampos2
                .Join(
                    _virtualDatabase.TodosClientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo2, a.cliente, a.venda, vendaProduto }
                )
                .GroupBy(a => a.clienteCampo2, a => a.vendaProduto)
                .Select(g => new { ClienteCampo2 = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.VendasProdutos);
        }

        /// <summary>
        /// The option object chooses the Campo2, client and sale tables, so its settings alone
        /// decide the source of the sales grouped under each Campo2 row.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            var vendas = options.GetTabelaVendas(_virtualDatabase);
            var clientes = options.GetTabela<VirtualDatabase.DataModel.Cliente>(_virtualDatabase);

            return options.GetTabela<VirtualDatabase.DataModel.ClienteCampo2>(_virtualDatabase)
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .GroupBy(a => a.clienteCampo2, a => a.venda)
                .Select(g => new { ClienteCampo2 = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        /// <summary>
        /// Maps each ClienteCampo2 row to the sales of all its clients. A sale appears once, under
        /// the Campo2 of its client, because each sale has a single ClienteID. Rows without sales
        /// are absent from the dictionary.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2 : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .GroupBy(a => a.clienteCampo2, a => a.venda)
                .Select(g => new { ClienteCampo2 = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Keeps only sales with Emissao inside the inclusive range before grouping, so a Campo2
        /// row whose clients sold nothing in the range gets no key.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2ForaPeriodo : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.clienteCampo2, a => a.venda)
                .Select(g => new { ClienteCampo2 = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosClientesCampos2
                .Join(
                    _virtualDatabase.TodosClientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .GroupBy(a => a.clienteCampo2, a => a.venda)
                .Select(g => new { ClienteCampo2 = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Groups clients by their ClienteCampo2 row. No sales are involved, so every client whose
        /// Campo2ID matches a row appears exactly once under it.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2 : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .GroupBy(a => a.clienteCampo2, a => a.cliente)
                .Select(g => new { ClienteCampo2 = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Clients are grouped per sale in range, so a client with three qualifying sales appears
        /// three times in its group. Callers that count distinct values, such as
        /// GetTotalPorEntidade, are not affected by the repeats.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2ForaPeriodo : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.clienteCampo2, a => a.cliente)
                .Select(g => new { ClienteCampo2 = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.Clientes);
        }

        /// <summary>
        /// Groups the clients of the given sales under their Campo2 rows, drawn from the
        /// ForaPeriodo collections. As in the dated overload, a client repeats once for each of its
        /// sales in the list.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.ClientesCampos2ForaPeriodo
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .GroupBy(a => a.clienteCampo2, a => a.cliente)
                .Select(g => new { ClienteCampo2 = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ClienteCampo2, x => x.Clientes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// Asks the other element for its clients grouped by that element's own entities. For each
        /// entity it then counts the distinct Campo2ID values among those clients. Example: an
        /// entity whose clients have Campo2ID 5, 5, 7 and 5 maps to 2. Repeated clients from
        /// per-sale grouping do not inflate the count. The count is boxed as object to fit the
        /// shared dictionary type.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento.GetClientesPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    ClientesCampos2 = x.Value.Select(cliente => cliente.Campo2ID).Distinct().Count(),
                    Elemento = x.Key
                })
                .ToDictionary(x => x.Elemento, x => x.ClientesCampos2 as object);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same counting as the flag overload, but the client lists come from the other element's
        /// date-filtered grouping. Entities with no client in range are therefore absent rather
        /// than mapped to 0.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    ClientesCampos2 = x.Value.Select(cliente => cliente.Campo2ID).Distinct().Count(),
                    Elemento = x.Key
                })
                .ToDictionary(x => x.Elemento, x => x.ClientesCampos2 as object);
        }

        /// <summary>
        /// Counts distinct Campo2ID per entity of the other element, restricted to the clients that
        /// element finds behind the given sales.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetClientesPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    ClientesCampos2 = x.Value.Select(cliente => cliente.Campo2ID).Distinct().Count(),
                    Elemento = x.Key
                })
                .ToDictionary(x => x.Elemento, x => x.ClientesCampos2 as object);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Returns the chained join unevaluated as pairs of Campo2 row and sale item. It runs each
        /// time it is enumerated and reads the collections as they are then. A Campo2 row appears
        /// once per item of its clients' sales.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2 : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => ((Entidade)a.clienteCampo2, vendaProduto)
                );
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same pairing as the flag overload, limited to items whose sale has Emissao inside the
        /// inclusive range. The sale is carried through the joins only so the filter can read its
        /// date.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2ForaPeriodo : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo2, a.cliente, a.venda, vendaProduto }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => ((Entidade)a.clienteCampo2, a.vendaProduto));
        }

        /// <summary>
        /// Pairs the caller's sale items with the Campo2 row of the sale's client, using
        /// ForaPeriodo clients and Campo2 rows. Items whose sale is missing from the given sales,
        /// or whose client is not found, are dropped.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.ClientesCampos2ForaPeriodo
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo2, a.cliente, venda }
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => ((Entidade)a.clienteCampo2, vendaProduto)
                );
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        /// <summary>
        /// Lazily pairs each client with its Campo2 row. Clients whose Campo2ID matches no row in
        /// the chosen collection are left out.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2 : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => ((Entidade)clienteCampo2, cliente)
                );
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Returns one pair per client who bought in the range. Unlike GetClientesPorEntidade, it
        /// does not repeat a client for each sale.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The qualifying client IDs are computed at call time and frozen by ToArray; Distinct
            // makes each ID occur once. A client with sales on days 2, 5 and 9 inside the range
            // therefore yields one ID and one pair. The rest of the query stays deferred.
            var clientesIds = (!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas)
                .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                .Select(x => x.ClienteID)
                .Distinct()
                .ToArray();

            var clientesCampos2 = !todasAsVendas ? _virtualDatabase.ClientesCampos2ForaPeriodo : _virtualDatabase.TodosClientesCampos2;
            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    clientesIds,
                    a => a.cliente.ID,
                    clienteID => clienteID,
                    (a, clienteID) => ((Entidade)a.clienteCampo2, a.cliente)
                );
        }

        /// <summary>
        /// Pairs each client who appears in the given sales with its Campo2 row, looking both up in
        /// the ForaPeriodo collections.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // The IDs are deduplicated before the join, so a client with several sales in the list
            // is paired only once.
            var clientesIDs = vendas.Select(x => x.ClienteID).Distinct().ToArray();
            
            var clientesCampos2 = _virtualDatabase.ClientesCampos2ForaPeriodo;
            var clientes = _virtualDatabase.ClientesForaPeriodo;

            return clientesCampos2
                .Join(
                    clientes,
                    clienteCampo2 => clienteCampo2.ID,
                    cliente => cliente.Campo2ID,
                    (clienteCampo2, cliente) => new { clienteCampo2, cliente }
                )
                .Join(
                    clientesIDs,
                    a => a.cliente.ID,
                    clienteID => clienteID,
                    (a, clienteID) => ((Entidade)a.clienteCampo2, a.cliente)
                );
        }

        /// <summary>
        /// Groups the plain sale and client collections by the period getPeriodo assigns to each
        /// sale's Emissao. It counts distinct Campo2ID values per period. Example: a period whose
        /// sales come from clients with Campo2ID 5, 5 and 7 maps to 2. Periods are compared by
        /// Periodo's equality, and periods with no sales get no key.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas
                .Join(
                    _virtualDatabase.Clientes,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente }
                )
                .GroupBy(
                    a => getPeriodo(a.venda.Emissao),
                    a => a.cliente.Campo2ID
                )
                .Select(g => new { Periodo = g.Key, Campo2 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => x.Campo2 as object);
        }

        /// <summary>
        /// Filters to the inclusive date range before grouping by period, using the ForaPeriodo
        /// sale and client collections. Periods outside the range never appear.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return _virtualDatabase.VendasForaPeriodo
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(
                    a => getPeriodo(a.venda.Emissao),
                    a => a.cliente.Campo2ID
                )
                .Select(g => new { Periodo = g.Key, Campo2 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => x.Campo2 as object);
        }

        /// <summary>
        /// Groups the caller's sales by period and counts the distinct Campo2 values of their
        /// clients, found in ClientesForaPeriodo. Sales whose client is not found are dropped.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente }
                )
                .GroupBy(
                    a => getPeriodo(a.venda.Emissao),
                    a => a.cliente.Campo2ID
                )
                .Select(g => new { Periodo = g.Key, Campo2 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => x.Campo2 as object);
        }

        /// <summary>
        /// Uses the singular name only when total is exactly 1. For example 1 gives the singular
        /// and 0 or 2 give the plural, and the name is lowercased. The number goes through
        /// FormatoTotal, so a total of 2.6 is printed as "3" yet still takes the plural.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            var nome = total != 1 ? NomePlural : NomeSingular;
            return $"Houve vendas para {FormatoTotal(total)} {nome.ToLower()} no período.";
        }

        /// <summary>
        /// The name is chosen by comparing the unrounded average with 1, so an average of 1.004
        /// shows as "1.00" with the plural name.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            var nome = total != 1 ? NomePlural : NomeSingular;
            return $"Há vendas para {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// Returns an empty string, so this element supplies no per-client average help text.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }
    }
}
