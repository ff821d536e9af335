using ValraRen.Helpers;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Application = System.Windows.Application;
using EntidadeClienteCampo5 = ValraRen.VirtualDatabase.DataModel.ClienteCampo5;

namespace ValraRen.Model.Elemento
{

    /// <summary>
    /// Gera informações de um cliente com campo 5
    /// </summary>
    public class ClienteCampo5 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Source of every table read below. It is set once in the constructor and is read-only
        /// afterwards.
        /// </summary>
        private readonly Database _virtualDatabase;

        /// <summary>
        /// The label comes from the database's description for TipoBanco, so changing that
        /// description changes every text built here, including the help messages at the end.
        /// </summary>
        public string NomeSingular
        {
            get
            {
                if (TipoBanco != null)
                    return _virtualDatabase.DescricaoTipoSingular((eTipo)TipoBanco);
                return "";
            }
        }
        /// <summary>
        /// Plural label from the same source. It is also used as Sigla and is chosen by the help
        /// texts whenever the number is not exactly 1.
        /// </summary>
        public string NomePlural
        {
            get
            {
                if (TipoBanco != null)
                    return _virtualDatabase.DescricaoTipoPlural((eTipo)TipoBanco);
                return "";
            }
        }
        /// <summary>
        /// FindResource searches the application's resources and throws if the key is absent, and
        /// the cast throws if the resource is not an ImageSource. Each read does a fresh lookup,
        /// because nothing is cached.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeCampoCliente5");
        /// <summary>
        /// Same lookup rules as Icone, here expecting a SolidColorBrush under the color key.
        /// </summary>
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeCampoCliente5");


        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        /// <summary>
        /// TipoBanco is never null here, which is what lets NomeSingular and NomePlural reach the
        /// database lookup.
        /// </summary>
        public eTipo? TipoBanco => eTipo.ClienteCampo5;
        public eTipoSelecao TipoElemento => eTipoSelecao.ClienteCampo5;
        /// <summary>
        /// N0 rounds to no decimals and uses the current culture's group separator. For example,
        /// 1234.4 becomes "1,234" under en-US. The totals produced in this class are counts, so
        /// they have no fraction anyway.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => string.Format("{0:N0}", valor);
        /// <summary>
        /// N2 keeps two decimals for averages. For example, 2.456 shows as "2.46" under en-US.
        /// </summary>
        public Func<double, string> FormatoMedia => valor => string.Format("{0:N2}", valor);
        /// <summary>
        /// Whole counts, matching the int values that GetTotalPorEntidade and GetTotalPorPeriodo
        /// box into their dictionaries.
        /// </summary>
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeCliente;

        /// <summary>
        /// First throws InvalidOperationException when the database has no Tipos row whose
        /// TipoColuna is ClienteCampo5, so that row must exist before this is read. If there are
        /// several such rows, only the first one's Ativo counts.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ClienteCampo5).Ativo;
        public bool RankingInvertido => false;

        public string Descricao => "Informação atrelada ao cliente";
        /// <summary>
        /// Reuses the plural label as the short name, so it is empty whenever NomePlural is.
        /// </summary>
        public string Sigla => NomePlural;

        /// <summary>
        /// Construtor padrão
        /// </summary>
        public ClienteCampo5(Database virtualDatabase)
        {
            // The reference is stored as given, and every member below dereferences it when used.
            _virtualDatabase = virtualDatabase;
        }

        #region Get Entidades

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5;
        }

        #endregion

        #region Get Total

        /// <summary>
        /// Counts the rows of ClientesCampos5 directly. Entities are therefore counted even when no
        /// client or sale points to them, unlike the dated overload, which counts only values
        /// reached through sales.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.ClientesCampos5.Count();
        }

        /// <summary>
        /// Delegates with the flag false, so the ForaPeriodo client and sale sets are used together
        /// with the range filter.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Counts the distinct Campo5ID values among clients with at least one sale whose Emissao
        /// lies in the inclusive range. For example, sales in range by clients A (Campo5ID 7), B
        /// (7) and C (9) give 2. A client with many sales still adds its value once, because of
        /// Distinct.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // When the flag is false, the ForaPeriodo sets are read instead of Clientes and
            // Vendas, and the Where below limits the period.
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // Inner join, so a sale whose ClienteID matches no client is dropped. The entity table
            // is not joined, so a Campo5ID without an entity row is still counted.
            return clientes.Join(
                                    vendas,
                                    cliente => cliente.ID,
                                    venda => venda.ClienteID,
                                    (cliente, venda) => new { cliente, venda }
                                )
                                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                .Select(a => a.cliente.Campo5ID)
                                .Distinct()
                                .Count();
        }

        /// <summary>
        /// Counts the distinct Campo5ID values of the clients behind the given sales, matched
        /// against ClientesForaPeriodo. No date filter is applied, so the caller's list alone
        /// defines the scope.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // A sale whose client is not in ClientesForaPeriodo contributes nothing to the count.
            return vendas.Join(
                            _virtualDatabase.ClientesForaPeriodo,
                            venda => venda.ClienteID,
                            cliente => cliente.ID,
                            (venda, cliente) => cliente.Campo5ID
                        ).Distinct().Count();
        }

        #endregion

        #region Get Vendas Produtos

        /// <summary>
        /// Delegates with the flag false, so the current entity, client, sale and item tables are
        /// used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Builds a map from entity to sale items by chaining three inner joins: entity ID to
        /// client Campo5ID, client ID to sale ClienteID, and sale ID to item VendaID. For example,
        /// entity 7 with clients A and B, where A has sale 10 with items p and q and B has no
        /// sales, maps 7 to {p, q}. An entity whose clients sold nothing is left out of the
        /// dictionary.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            var queryJoinCliente = clienteCampo5.Join(
                                                        clientes,
                                                        clienteCampo5 => clienteCampo5.ID,
                                                        cliente => cliente.Campo5ID,
                                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                                    );

            // Every table choice follows the same flag, so all four sources come from one set.
            // Because the joins are inner joins, rows whose keys exist in only one set would be
            // lost if the sets were mixed.
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var queryJoinVenda = queryJoinCliente.Join(
                                                vendas,
                                                a => a.cliente.ID,
                                                venda => venda.ClienteID,
                                                (a, venda) => new { a, venda }
                                             );

            IEnumerable<VendaProduto> vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            // The key a.a.a.clienteCampo5 walks back through the nested anonymous types (item
            // pair, sale pair, client pair) to the entity. Only the item is kept as the group
            // element.
            var query = queryJoinVenda.Join(
                                                    vendasProdutos,
                                                    a => a.venda.ID,
                                                    vendaProduto => vendaProduto.VendaID,
                                                    (a, vendaProduto) => new { a, vendaProduto }
                                                 )
                                                 .GroupBy(
                                                    a => a.a.a.clienteCampo5,
                                                    a => a.vendaProduto
                                                 );

            // Each dictionary key comes from one GroupBy group. The values are projections over
            // already built groups, so reading them again does not repeat the joins.
            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                VendasProdutos = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.VendasProdutos);
        }

        /// <summary>
        /// Delegates with the flag false, so the ForaPeriodo tables are used before the range
        /// filter.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same chain as the undated version, but when the flag is false it reads the ForaPeriodo
        /// tables. The Where keeps only items whose parent sale has Emissao between dataInicial and
        /// dataFinal, both included. If dataInicial is after dataFinal, no sale passes and the
        /// dictionary is empty.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5ForaPeriodo;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            var queryJoinCliente = clienteCampo5.Join(
                                                        clientes,
                                                        clienteCampo5 => clienteCampo5.ID,
                                                        cliente => cliente.Campo5ID,
                                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                                    );

            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var queryJoinVenda = queryJoinCliente.Join(
                                                vendas,
                                                a => a.cliente.ID,
                                                venda => venda.ClienteID,
                                                (a, venda) => new { a, venda }
                                             );
            IEnumerable<VendaProduto> vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            // The date test runs after the item join, on the sale carried in a.a. Every item
            // inherits its own sale's date, so a sale outside the range removes all of its items.
            var query = queryJoinVenda.Join(
                                                    vendasProdutos,
                                                    a => a.venda.ID,
                                                    vendaProduto => vendaProduto.VendaID,
                                                    (a, vendaProduto) => new { a, vendaProduto }
                                                 )
                                                 .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                                                 .GroupBy(
                                                    a => a.a.a.clienteCampo5,
                                                    a => a.vendaProduto
                                                 );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                VendasProdutos = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = _virtualDatabase.TodosClientesCampos5.Join(
                                    _virtualDatabase.TodosClientes,
                                    clienteCampo5 => clienteCampo5.ID,
                                    cliente => cliente.Campo5ID,
                                    (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                )
                                .Join(
                                    vendas,
                                    a => a.cliente.ID,
                                    venda => venda.ClienteID,
                                    (a, venda) => new { a, venda }
                                )
                                .Join(
                                         vendasProdutos,
                                         a => a.venda.ID,
                                         vendaProduto => vendaProduto.VendaID,
                                         (a, vendaProduto) => new { a, vendaProduto }
                                    )
                                .GroupBy(
                                    a => a.a.a.clienteCampo5,
                                    a => a.vendaProduto
                                );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                VendasProdutos = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.VendasProdutos);
        }

        #endregion

        #region Get Vendas

        /// <summary>
        /// The options object chooses the tables: GetTabelaVendas for sales, and GetTabela&lt;T&gt;
        /// for clients and entities, each given this database. After the two joins, sales are
        /// grouped under their client's entity, so each joined sale appears once.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            IEnumerable<Venda> vendas = options.GetTabelaVendas(_virtualDatabase);
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = options.GetTabela<VirtualDatabase.DataModel.Cliente>(_virtualDatabase);
            var query = options.GetTabela<EntidadeClienteCampo5>(_virtualDatabase)
                                .Join(
                                    clientes,
                                    clienteCampo5 => clienteCampo5.ID,
                                    cliente => cliente.Campo5ID,
                                    (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                )
                                .Join(
                                        vendas,
                                        a => a.cliente.ID,
                                        venda => venda.ClienteID,
                                        (a, venda) => new { a, venda }
                                     )
                                 .GroupBy(
                                    a => a.a.clienteCampo5,
                                    a => a.venda
                                );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                Vendas = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.Vendas);
        }

        /// <summary>
        /// Delegates with the flag false, so the current tables are used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        /// <summary>
        /// Maps each entity to its sales through two inner joins. Items are not involved, so sales
        /// without items are still listed. For example, clients A and B, both with Campo5ID 7, with
        /// sales 10 and 11, give 7 -&gt; {10, 11}.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            var queryJoinCliente = clienteCampo5.Join(
                                                        clientes,
                                                        clienteCampo5 => clienteCampo5.ID,
                                                        cliente => cliente.Campo5ID,
                                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                                    );

            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            // Here the key is only two levels deep, a.a.clienteCampo5, because there is no item
            // join.
            var query = queryJoinCliente.Join(
                                                vendas,
                                                a => a.cliente.ID,
                                                venda => venda.ClienteID,
                                                (a, venda) => new { a, venda }
                                             )
                                             .GroupBy(
                                                a => a.a.clienteCampo5,
                                                a => a.venda
                                             );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                Vendas = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.Vendas);
        }

        /// <summary>
        /// Delegates with the flag false, so the ForaPeriodo sets are used before the range filter.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Dated version: when the flag is false, it reads the ForaPeriodo entity, client and sale
        /// sets, and only sales with Emissao inside the inclusive range are grouped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5ForaPeriodo;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            var queryJoinCliente = clienteCampo5.Join(
                                                        clientes,
                                                        clienteCampo5 => clienteCampo5.ID,
                                                        cliente => cliente.Campo5ID,
                                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                                    );

            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var query = queryJoinCliente.Join(
                                                vendas,
                                                a => a.cliente.ID,
                                                venda => venda.ClienteID,
                                                (a, venda) => new { a, venda }
                                             )
                                             .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                             .GroupBy(
                                                a => a.a.clienteCampo5,
                                                a => a.venda
                                             );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                Vendas = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = _virtualDatabase.TodosClientesCampos5.Join(
                                    _virtualDatabase.TodosClientes,
                                    clienteCampo5 => clienteCampo5.ID,
                                    cliente => cliente.Campo5ID,
                                    (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                )
                                .Join(
                                    vendas,
                                    a => a.cliente.ID,
                                    venda => venda.ClienteID,
                                    (a, venda) => new { a, venda }
                                )
                                .GroupBy(
                                    a => a.a.clienteCampo5,
                                    a => a.venda
                                );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                Vendas = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.Vendas);
        }

        #endregion

        #region Get Clientes

        /// <summary>
        /// Delegates with the flag false, so the current entity and client tables are used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Groups clients by entity with a single join on Campo5ID and no look at sales. Every
        /// client whose Campo5ID matches an entity is listed, whether or not it bought anything,
        /// and entities with no clients are absent.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            var query = clienteCampo5.Join(
                                        clientes,
                                        clienteCampo5 => clienteCampo5.ID,
                                        cliente => cliente.Campo5ID,
                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                    )
                                    .GroupBy(
                                        a => a.clienteCampo5,
                                        a => a.cliente
                                    );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                Clientes = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Here the join goes through sales, and the group element is the client taken from each
        /// sale pair. A client with three sales in range therefore appears three times in its
        /// entity's list. Consumers that count distinct Campo5ID values, such as
        /// GetTotalPorEntidade, are unaffected by the repeats.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5ForaPeriodo;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            var queryJoinCliente = clienteCampo5.Join(
                                        clientes,
                                        clienteCampo5 => clienteCampo5.ID,
                                        cliente => cliente.Campo5ID,
                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                    );

            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            // Only sales inside the inclusive range keep their client in the result, so clients
            // with no sale in range drop out.
            var query = queryJoinCliente.Join(
                                                vendas,
                                                a => a.cliente.ID,
                                                venda => venda.ClienteID,
                                                (a, venda) => new { a, venda }
                                             )
                                             .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                             .GroupBy(
                                                a => a.a.clienteCampo5,
                                                a => a.a.cliente
                                             );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                Clientes = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.Clientes);
        }

        /// <summary>
        /// Uses the ForaPeriodo entity and client sets with the caller's sales. As in the dated
        /// version, each client is repeated once per supplied sale of theirs.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = _virtualDatabase.ClientesCampos5ForaPeriodo.Join(
                                    _virtualDatabase.ClientesForaPeriodo,
                                    clienteCampo5 => clienteCampo5.ID,
                                    cliente => cliente.Campo5ID,
                                    (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                )
                                .Join(
                                    vendas,
                                    a => a.cliente.ID,
                                    venda => venda.ClienteID,
                                    (a, venda) => new { a, venda }
                                )
                                .GroupBy(
                                    a => a.a.clienteCampo5,
                                    a => a.a.cliente
                                );

            return query.Select(
                            g => new
                            {
                                ClienteCampo5 = g.Key,
                                Clientes = g.Select(x => x)
                            }
                        ).ToDictionary(x => x.ClienteCampo5 as Entidade, x => x.Clientes);
        }

        #endregion

        #region Get Total Por Entidade

        /// <summary>
        /// Delegates with the flag false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// Cross-tabulates against another element. That element groups clients under its own
        /// entities, and each group is reduced to the number of distinct Campo5ID values. For
        /// example, if elemento puts clients A (7), B (7) and C (9) under one of its entities, that
        /// entity maps to 2. The count is boxed as object to fit the shared dictionary type.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento.GetClientesPorEntidade(todasAsVendas)
                            .Select(x => new
                            {
                                Elemento = x.Key,
                                ClientesCampos5 = x.Value.Select(cliente => cliente.Campo5ID).Distinct().Count()
                            }
                            )
                            .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos5);
        }

        /// <summary>
        /// Delegates with the flag false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same reduction over elemento's dated client grouping. Any client repeated for several
        /// sales collapses under Distinct.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas)
                            .Select(x => new
                            {
                                Elemento = x.Key,
                                ClientesCampos5 = x.Value.Select(cliente => cliente.Campo5ID).Distinct().Count()
                            }
                            )
                            .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos5);
        }

        /// <summary>
        /// Same reduction over elemento's grouping of the supplied sales. The lists are passed
        /// through unchanged.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetClientesPorEntidade(vendas, vendasProdutos)
                            .Select(x => new
                            {
                                Elemento = x.Key,
                                ClientesCampos5 = x.Value.Select(cliente => cliente.Campo5ID).Distinct().Count()
                            }
                            )
                            .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos5);
        }

        #endregion

        #region Get Queries

        #region Vendas Produtos

        /// <summary>
        /// Delegates with the flag false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Flat form of GetVendasProdutosPorEntidade: one (entity, item) tuple per item reached
        /// through the same three joins, with no grouping. The tables are picked when the method is
        /// called, but the joins run only when the sequence is enumerated, and again on each
        /// enumeration.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            var queryJoinCliente = clienteCampo5.Join(
                                                        clientes,
                                                        clienteCampo5 => clienteCampo5.ID,
                                                        cliente => cliente.Campo5ID,
                                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                                    );

            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var queryJoinVenda = queryJoinCliente.Join(
                                                vendas,
                                                a => a.cliente.ID,
                                                venda => venda.ClienteID,
                                                (a, venda) => new { a, venda }
                                             );

            IEnumerable<VendaProduto> vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            var query = queryJoinVenda.Join(
                                                    vendasProdutos,
                                                    a => a.venda.ID,
                                                    vendaProduto => vendaProduto.VendaID,
                                                    (a, vendaProduto) => new
                                                    {
                                                        clienteCampo5 = a.a.clienteCampo5,
                                                        vendaProduto = vendaProduto
                                                    }
                                                 );

            // ValueTuple elements are positional, so the names entidade and vendaProduto in the
            // return type apply by order.
            return query.Select(
                                    a => new ValueTuple <Entidade, VendaProduto>(a.clienteCampo5, a.vendaProduto)
                                );
        }

        /// <summary>
        /// Delegates with the flag false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Dated flat pairs. The projection carries the sale along only so that the Where can test
        /// its Emissao, and the final Select drops it.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5ForaPeriodo;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            var queryJoinCliente = clienteCampo5.Join(
                                                        clientes,
                                                        clienteCampo5 => clienteCampo5.ID,
                                                        cliente => cliente.Campo5ID,
                                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                                    );

            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var queryJoinVenda = queryJoinCliente.Join(
                                                vendas,
                                                a => a.cliente.ID,
                                                venda => venda.ClienteID,
                                                (a, venda) => new { a, venda }
                                             );

            IEnumerable<VendaProduto> vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var query = queryJoinVenda.Join(
                                                    vendasProdutos,
                                                    a => a.venda.ID,
                                                    vendaProduto => vendaProduto.VendaID,
                                                    (a, vendaProduto) => new
                                                    {
                                                        venda = a.venda,
                                                        clienteCampo5 = a.a.clienteCampo5,
                                                        vendaProduto = vendaProduto
                                                    }
                                                 )
                                                 .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);

            return query.Select(
                                    a => new ValueTuple<Entidade, VendaProduto>(a.clienteCampo5, a.vendaProduto)
                                );
        }

        /// <summary>
        /// Pairs for caller-supplied sales and items, joined against the ForaPeriodo entity and
        /// client sets. The tuple is built directly in the last join, with no date filter.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = _virtualDatabase.ClientesCampos5ForaPeriodo.Join(
                                    _virtualDatabase.ClientesForaPeriodo,
                                    clienteCampo5 => clienteCampo5.ID,
                                    cliente => cliente.Campo5ID,
                                    (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                )
                                .Join(
                                    vendas,
                                    a => a.cliente.ID,
                                    venda => venda.ClienteID,
                                    (a, venda) => new { a, venda }
                                )
                                .Join(
                                         vendasProdutos,
                                         a => a.venda.ID,
                                         vendaProduto => vendaProduto.VendaID,
                                         (a, vendaProduto) => new ValueTuple<Entidade, VendaProduto>(a.a.clienteCampo5, vendaProduto)
                                    );

            return query;
        }

        #endregion

        #region Clientes

        /// <summary>
        /// Retorna todos os clientes de maneira sequencial em uma dupla com a entidade
        /// </summary>
        /// <returns>Retorna todos os clientes de maneira sequencial em uma dupla com a entidade</returns>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            // Delegates with the flag false.
            return GetQueryClientes(false);
        }

        /// <summary>
        /// Retorna todos os clientes de maneira sequencial em uma dupla com a entidade
        /// </summary>
        /// <param name="todasAsVendas">Se irá pegar todas as vendas ou apenas as vendas fora do período</param>
        /// <returns>Retorna todos os clientes de maneira sequencial em uma dupla com a entidade</returns>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            // With the flag false, the current ClientesCampos5 and Clientes tables are read. No
            // sale table is involved, so clients without sales are included, each once per
            // matching entity.
            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            var query = clienteCampo5.Join(
                                        clientes,
                                        clienteCampo5 => clienteCampo5.ID,
                                        cliente => cliente.Campo5ID,
                                        (clienteCampo5, cliente) => new ValueTuple<Entidade, VirtualDatabase.DataModel.Cliente>(clienteCampo5, cliente)
                                    );

            return query;
        }

        /// <summary>
        /// Retorna todos os clientes de maneira sequencial em uma dupla com a entidade
        /// </summary>
        /// <param name="dataInicial">Data inicial para filtro dentro do período</param>
        /// <param name="dataFinal">Data final para filtro dentro do período</param>
        /// <returns>Retorna todos os clientes de maneira sequencial em uma dupla com a entidade</returns>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Delegates with the flag false.
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Retorna todos os clientes de maneira sequencial em uma dupla com a entidade
        /// </summary>
        /// <param name="dataInicial">Data inicial para filtro dentro do período</param>
        /// <param name="dataFinal">Data final para filtro dentro do período</param>
        /// <param name="todasAsVendas">Se irá pegar todas as vendas ou apenas as vendas fora do período</param>
        /// <returns>Retorna todos os clientes de maneira sequencial em uma dupla com a entidade</returns>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Distinct client IDs of the sales in the inclusive range are collected eagerly into
            // an array at call time, so a client is matched at most once however many sales it
            // had. For example, two sales by client 4 and one by client 5 give [4, 5].
            int[] clienteIds = (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo)
                                        .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                                        .Select(x => x.ClienteID)
                                        .Distinct()
                                        .ToArray();

            IEnumerable<EntidadeClienteCampo5> clienteCampo5 = todasAsVendas ? _virtualDatabase.TodosClientesCampos5 : _virtualDatabase.ClientesCampos5ForaPeriodo;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            // The second join keeps only clients whose ID is in that array, acting as a filter.
            // Unlike GetClientesPorEntidade with dates, a client is not repeated per sale.
            var query = clienteCampo5.Join(
                                        clientes,
                                        clienteCampo5 => clienteCampo5.ID,
                                        cliente => cliente.Campo5ID,
                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                    )
                                    .Join(
                                        clienteIds,
                                        a => a.cliente.ID,
                                        clienteID => clienteID,
                                        (a, clienteID) => new ValueTuple<Entidade, VirtualDatabase.DataModel.Cliente>(a.clienteCampo5, a.cliente)
                                    );

            return query;
        }

        /// <summary>
        /// Retorna todos os clientes de maneira sequencial em uma dupla com a entidade
        /// </summary>
        /// <param name="vendas">Vendas para fazer a busca</param>
        /// <param name="vendasProdutos">Vendas Produtos</param>
        /// <returns>Retorna todos os clientes de maneira sequencial em uma dupla com a entidade</returns>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Same distinct-ID step over the caller's sales, with no date filter.
            int[] clienteIds = vendas.Select(x => x.ClienteID).Distinct().ToArray();

            // Matches against the ForaPeriodo entity and client sets, so a supplied sale whose
            // client exists only in the full tables yields nothing.
            var query = _virtualDatabase.ClientesCampos5ForaPeriodo.Join(
                                        _virtualDatabase.ClientesForaPeriodo,
                                        clienteCampo5 => clienteCampo5.ID,
                                        cliente => cliente.Campo5ID,
                                        (clienteCampo5, cliente) => new { clienteCampo5, cliente }
                                    )
                                    .Join(
                                        clienteIds,
                                        a => a.cliente.ID,
                                        clienteID => clienteID,
                                        (a, clienteID) => new ValueTuple<Entidade, VirtualDatabase.DataModel.Cliente>(a.clienteCampo5, a.cliente)
                                    );

            return query;
        }

        #endregion

        #endregion

        #region Get Total Por Período

        /// <summary>
        /// Counts the distinct Campo5ID values per period over the current Vendas and Clientes.
        /// Each sale's Emissao is mapped by getPeriodo, and the clients' field values within a
        /// period are made distinct. For example, with a month mapper, January sales by clients
        /// with Campo5ID 7, 7 and 9 give January -&gt; 2. Periods without sales are absent, and the
        /// entity table is not joined.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas.Join(
                                _virtualDatabase.Clientes,
                                venda => venda.ClienteID,
                                cliente => cliente.ID,
                                (venda, cliente) => new
                                {
                                    venda,
                                    cliente
                                }
                            )
                            .GroupBy(
                                a => getPeriodo(a.venda.Emissao),
                                a => a.cliente.Campo5ID
                             )
                             .Select(
                                g => new
                                {
                                    Periodo = g.Key,
                                    Campo5 = g.Distinct().Count()
                                }
                             )
                             .ToDictionary(x => x.Periodo, x => (object)x.Campo5);
        }
        /// <summary>
        /// Dated version over the ForaPeriodo sales and clients. The range filter runs before
        /// getPeriodo, so a period that lies partly outside the range counts only its in-range
        /// days.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return _virtualDatabase.VendasForaPeriodo.Join(
                                _virtualDatabase.ClientesForaPeriodo,
                                venda => venda.ClienteID,
                                cliente => cliente.ID,
                                (venda, cliente) => new
                                {
                                    venda,
                                    cliente
                                }
                            )
                            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                            .GroupBy(
                                a => getPeriodo(a.venda.Emissao),
                                a => a.cliente.Campo5ID
                             )
                             .Select(
                                g => new
                                {
                                    Periodo = g.Key,
                                    Campo5 = g.Distinct().Count()
                                }
                             )
                             .ToDictionary(x => x.Periodo, x => (object)x.Campo5);
        }

        /// <summary>
        /// Uses the supplied sales against ClientesForaPeriodo with no date filter. The period
        /// mapping and the distinct count work as in the current-table version.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.Join(
                                _virtualDatabase.ClientesForaPeriodo,
                                venda => venda.ClienteID,
                                cliente => cliente.ID,
                                (venda, cliente) => new
                                {
                                    venda,
                                    cliente
                                }
                            )
                            .GroupBy(
                                a => getPeriodo(a.venda.Emissao),
                                a => a.cliente.Campo5ID
                             )
                             .Select(
                                g => new
                                {
                                    Periodo = g.Key,
                                    Campo5 = g.Distinct().Count()
                                }
                             )
                             .ToDictionary(x => x.Periodo, x => (object)x.Campo5);
        }

        #endregion

        #region Textos

        /// <summary>
        /// Picks the label by exact comparison with 1, so 0 and 2 take the plural and only 1 takes
        /// the singular. The number is formatted by FormatoTotal, and the label is lowercased with
        /// the current culture.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            string texto = total != 1 ? NomePlural : NomeSingular;
            return $"Houve vendas para {FormatoTotal(total)} {texto.ToLower()} no período.";
        }

        /// <summary>
        /// Same singular or plural choice, but applied to an average. For example, 1.004 shows as
        /// "1.00" through FormatoMedia yet takes the plural, because it is not exactly 1.
        /// nomePeriodo is inserted as given.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            string texto = total != 1 ? NomePlural : NomeSingular;
            return $"Há vendas para {FormatoMedia(total)} {texto.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// Returns an empty string for every input, whatever the total.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }

        #endregion
    }
}
