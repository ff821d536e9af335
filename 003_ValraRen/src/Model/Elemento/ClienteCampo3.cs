/*
 * Measures and groups sales by one client attribute table, the "campo 3" entities held in the
 * in-memory Database. The queries follow the chain campo3 entity → client (through
 * Cliente.Campo3ID) → sale (through Venda.ClienteID) → sale item (through VendaProduto.VendaID),
 * all with inner joins. Most operations come in three shapes: an optional todasAsVendas flag, an
 * inclusive date range on Venda.Emissao, or caller-supplied sale lists. Results are dictionaries
 * keyed by the campo3 entity, flat (entity, row) sequences, or counts of distinct Campo3ID values
 * per group or period. The only shared state is the Database reference, so every call reflects
 * whatever that object holds at that moment.
 */
using ValraRen.Views.Controls.PopupSelecao;
using System.Windows;
using System.Windows.Media;
using Autofac;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Implements both IElemento and IElementoFiltro. An instance can therefore be the element
    /// being measured and can also be passed as the elemento argument of a GetTotalPorEntidade
    /// overload. In that second role its GetClientesPorEntidade overloads supply the client groups.
    /// </summary>
    public class ClienteCampo3(Database virtualDatabase) : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Captures the primary-constructor parameter in a readonly field that every query reads.
        /// The null-forgiving operators used on it below only silence compiler warnings and add no
        /// runtime check.
        /// </summary>
        private readonly Database _virtualDatabase = virtualDatabase;

        /// <summary>
        /// TipoBanco in this class always returns a non-null value, so the empty-string branch is
        /// never taken here. The cast only unwraps the nullable before asking the database for the
        /// singular description.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase!.DescricaoTipoSingular((eTipo)TipoBanco) : "";
        /// <summary>
        /// Same shape as NomeSingular, using the plural description. Sigla and the plural forms of
        /// the help texts also read from this value.
        /// </summary>
        public string NomePlural => TipoBanco != null ? _virtualDatabase!.DescricaoTipoPlural((eTipo)TipoBanco) : "";
        /// <summary>
        /// FindResource runs on every get and dereferences Application.Current. It therefore needs
        /// a running WPF application, and it throws if the resource key is not defined in the
        /// application's resources.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeCampoCliente3");
        /// <summary>
        /// Resolved from application resources on each access, like Icone. The cast assumes the
        /// resource is a SolidColorBrush; any other brush type makes the cast throw.
        /// </summary>
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeCampoCliente3");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        /// <summary>
        /// Fixed to ClienteCampo3. The same member is used by PossuiAcesso to pick the matching
        /// entry in Tipos, and by the name properties for their descriptions.
        /// </summary>
        public eTipo? TipoBanco => eTipo.ClienteCampo3;
        public eTipoSelecao TipoElemento => eTipoSelecao.ClienteCampo3;
        /// <summary>
        /// N0 rounds to a whole number and inserts the current culture's group separators. For
        /// example, 1234.0 becomes "1,234" under en-US and "1.234" under pt-BR. GetAjudaTotal uses
        /// this formatter when it builds its message.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => $"{valor:N0}";
        /// <summary>
        /// N2 keeps two decimals with the current culture's separators, so an average of 2.5 is
        /// shown as "2.50" under en-US. Used by GetAjudaMediaPorPeriodo.
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => $"{valor:N2}";
        /// <summary>
        /// Matches the totals this class produces. GetTotalPorEntidade and GetTotalPorPeriodo box
        /// Distinct().Count() results, which are int values.
        /// </summary>
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeCliente;
        /// <summary>
        /// Recomputed on every access. First throws InvalidOperationException when Tipos has no
        /// entry whose TipoColuna is ClienteCampo3, so callers need that entry to be present in the
        /// database.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase!.Tipos
            .First(x => x.TipoColuna == eTipo.ClienteCampo3)
            .Ativo;
        public bool RankingInvertido => false;
        public string Descricao => "Informação atrelada ao cliente";
        /// <summary>
        /// Reuses the plural description, so it is empty only when that description is empty.
        /// </summary>
        public string Sigla => NomePlural;

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas) => todasAsVendas ? _virtualDatabase!.TodosClientesCampos3 : _virtualDatabase!.ClientesCampos3;
        /// <summary>
        /// Counts the entries of ClientesCampos3 directly, with no join to clients or sales. This
        /// differs from the date-range overloads, which count only campo3 values reached through at
        /// least one sale.
        /// </summary>
        public double GetTotal() => _virtualDatabase!.ClientesCampos3.Count();
        /// <summary>
        /// Shortcut that passes todasAsVendas = false, so the ForaPeriodo collections are used.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);
        /// <summary>
        /// Joins clients to their sales, keeps sales whose Emissao lies within both bounds
        /// inclusive, and then counts the distinct Campo3ID values. Example: in-range sales from
        /// client A (Campo3ID 7), client B (Campo3ID 7) and client C (Campo3ID 9) project to 7, 7
        /// and 9, and the count is 2. When dataInicial is later than dataFinal, no sale passes the
        /// filter and the result is 0.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (from cliente in todasAsVendas
                                                                                                                         ? _virtualDatabase!.TodosClientes
                                                                                                                         : _virtualDatabase!.ClientesForaPeriodo
                                                                                                 join venda in todasAsVendas
                                                                                                             ? _virtualDatabase!.TodasVendas
                                                                                                             : _virtualDatabase!.VendasForaPeriodo
                                                                                                     on cliente.ID equals venda.ClienteID
                                                                                                 where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                                                                                                 select new { cliente, venda })
                                                                                                 .Select(a => a.cliente.Campo3ID)
                                                                                                 .Distinct()
                                                                                                 .Count();
        /// <summary>
        /// Counts distinct Campo3ID values among the clients of the given sales, matched against
        /// ClientesForaPeriodo with no date filter. A sale whose ClienteID has no match in that
        /// collection contributes nothing.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Example: three sales from clients whose Campo3ID values are 1, 1 and 2 give a count
            // of 2.
            return (from venda in vendas
                     join cliente in _virtualDatabase.ClientesForaPeriodo
                         on venda.ClienteID equals cliente.ID
                     select cliente.Campo3ID)
                     .Distinct()
                     .Count();
        }
        /// <summary>
        /// Shortcut that passes false, so the default collections (ClientesCampos3, Clientes,
        /// Vendas, VendasProduto) are used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade() => GetVendasProdutosPorEntidade(false);
        /// <summary>
        /// Walks campo3 → client → sale → sale item and groups the item rows by campo3 entity.
        /// Because every join is inner, a campo3 value with no clients, sales or items gets no key.
        /// The values are projections over each group's rows, so an item is listed once for each
        /// join path that reaches it. GroupBy yields each campo3 entity once, which keeps
        /// ToDictionary from meeting a duplicate key.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                                         ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                                         : _virtualDatabase!.ClientesCampos3
                                                                                                                    join cliente in todasAsVendas
                                                                                                                                    ? _virtualDatabase!.TodosClientes
                                                                                                                                    : _virtualDatabase!.Clientes
                                                                                                                        on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                                    join venda in todasAsVendas
                                                                                                                                ? _virtualDatabase!.TodasVendas
                                                                                                                                : _virtualDatabase!.Vendas
                                                                                                                        on cliente.ID equals venda.ClienteID
                                                                                                                    join vendaProduto in todasAsVendas
                                                                                                                                ? _virtualDatabase!.TodasVendasProduto
                                                                                                                                : _virtualDatabase!.VendasProduto
                                                                                                                        on venda.ID equals vendaProduto.VendaID
                                                                                                                    select new { clienteCampo3, venda, vendaProduto })
                                                                                                                    .GroupBy(x => x.clienteCampo3)
                                                                                                                    .Select(g => new { ClienteCampo3 = g.Key, VendasProdutos = g.Select(x => x.vendaProduto) })
                                                                                                                    .ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.VendasProdutos);
        /// <summary>
        /// Shortcut that passes false, so the ForaPeriodo collections are used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                                                                   ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                                                                   : _virtualDatabase!.ClientesCampos3ForaPeriodo
                                                                                                                                              join cliente in todasAsVendas
                                                                                                                                                          ? _virtualDatabase!.TodosClientes
                                                                                                                                                          : _virtualDatabase!.ClientesForaPeriodo
                                                                                                                                                  on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                                                              join venda in todasAsVendas
                                                                                                                                                          ? _virtualDatabase!.TodasVendas
                                                                                                                                                          : _virtualDatabase!.VendasForaPeriodo
                                                                                                                                                  on cliente.ID equals venda.ClienteID
                                                                                                                                              join vendaProduto in todasAsVendas
                                                                                                                                                          ? _virtualDatabase!.TodasVendasProduto
                                                                                                                                                          : _virtualDatabase!.VendasProdutoForaPeriodo
                                                                                                                                                  on venda.ID equals vendaProduto.VendaID
                                                                                                                                              where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                                                                                                                                              select new { clienteCampo3, venda, vendaProduto })
                                                                                                                                              .GroupBy(x => x.clienteCampo3)
                                                                                                                                              .Select(g => new { ClienteCampo3 = g.Key, VendasProdutos = g.Select(x => x.vendaProduto) })
                                                                                                                                              .ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.VendasProdutos);
        /// <summary>
        /// Leaves the choice of source collections to ConsultaBancoOptions: GetTabela&lt;T&gt;
        /// supplies the campo3 and client tables, and GetTabelaVendas supplies the sales. The
        /// grouping then matches the other GetVendasPorEntidade overloads. A sale appears under the
        /// campo3 entity of its client, and campo3 values without sales get no key.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options) => (from clienteCampo3 in options.GetTabela<ValraRen.VirtualDatabase.DataModel.ClienteCampo3>(_virtualDatabase!)
                                                                                                                   join cliente in options.GetTabela<VirtualDatabase.DataModel.Cliente>(_virtualDatabase!)
                                                                                                                       on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                                   join venda in options.GetTabelaVendas(_virtualDatabase!)
                                                                                                                       on cliente.ID equals venda.ClienteID
                                                                                                                   select new { clienteCampo3, venda })
                                                                                                                   .GroupBy(x => x.clienteCampo3)
                                                                                                                   .Select(g => new { ClienteCampo3 = g.Key, Vendas = g.Select(x => x.venda) })
                                                                                                                   .ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.Vendas);
        /// <summary>
        /// Shortcut that passes false, so ClientesCampos3, Clientes and Vendas are used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() => GetVendasPorEntidade(false);
        /// <summary>
        /// Groups sales by the campo3 entity of their client. There is no sale-item join, so a sale
        /// with no items still appears. With every join inner, only campo3 values that have at
        /// least one sale become keys.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                        ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                        : _virtualDatabase!.ClientesCampos3
                                                                                                     join cliente in todasAsVendas
                                                                                                                    ? _virtualDatabase!.TodosClientes
                                                                                                                    : _virtualDatabase!.Clientes
                                                                                                            on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                     join venda in todasAsVendas
                                                                                                                    ? _virtualDatabase!.TodasVendas
                                                                                                                    : _virtualDatabase!.Vendas
                                                                                                            on cliente.ID equals venda.ClienteID
                                                                                                     select new { clienteCampo3, venda })
                                                                                                    .GroupBy(x => x.clienteCampo3)
                                                                                                    .Select(g => new { ClienteCampo3 = g.Key, Vendas = g.Select(x => x.venda) })
                                                                                                    .ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.Vendas);
        /// <summary>
        /// Shortcut that passes false, so the ForaPeriodo collections are used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasPorEntidade(dataInicial, dataFinal, false);
        /// <summary>
        /// Adds the inclusive Emissao filter to the sales grouping. Example: for the range 1 to 31
        /// of a month, a sale issued on day 31 is kept and one issued on day 1 of the next month is
        /// dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                                               ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                                               : _virtualDatabase!.ClientesCampos3ForaPeriodo
                                                                                                                                     join cliente in todasAsVendas
                                                                                                                                                   ? _virtualDatabase!.TodosClientes
                                                                                                                                                   : _virtualDatabase!.ClientesForaPeriodo
                                                                                                                                             on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                                                     join venda in todasAsVendas
                                                                                                                                                   ? _virtualDatabase!.TodasVendas
                                                                                                                                                   : _virtualDatabase!.VendasForaPeriodo
                                                                                                                                             on cliente.ID equals venda.ClienteID
                                                                                                                                     where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                                                                                                                                     select new { clienteCampo3, venda })
                                                                                                                                 .GroupBy(x => x.clienteCampo3)
                                                                                                                                 .Select(g => new { ClienteCampo3 = g.Key, Vendas = g.Select(x => x.venda) })
                                                                                                                                 .ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.Vendas);
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = (from clienteCampo3 in _virtualDatabase.TodosClientesCampos3
                         join cliente in _virtualDatabase.TodosClientes
                             on clienteCampo3.ID equals cliente.Campo3ID
                         join venda in vendas
                             on cliente.ID equals venda.ClienteID
                         join vendaProduto in vendasProdutos
                             on venda.ID equals vendaProduto.VendaID
                         select new { clienteCampo3, venda, vendaProduto })
                        .GroupBy(x => x.clienteCampo3)
                        .Select(g => new { ClienteCampo3 = g.Key, VendasProdutos = g.Select(x => x.vendaProduto) });

            // Keys come from the GroupBy above, each campo3 entity once, so ToDictionary does not
            // hit a duplicate key. The cast only widens the key type to Entidade.
            var dict = query.ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.VendasProdutos);

            return dict;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = (from clienteCampo3 in _virtualDatabase.TodosClientesCampos3
                         join cliente in _virtualDatabase.TodosClientes
                             on clienteCampo3.ID equals cliente.Campo3ID
                         join venda in vendas
                             on cliente.ID equals venda.ClienteID
                         select new { clienteCampo3, venda })
                        .GroupBy(x => x.clienteCampo3)
                        .Select(g => new { ClienteCampo3 = g.Key, Vendas = g.Select(x => x.venda) });

            var dict = query
                .ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.Vendas);

            return dict;
        }

        /// <summary>
        /// Shortcut that passes false, so ClientesCampos3 and Clientes are used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() => GetClientesPorEntidade(false);
        /// <summary>
        /// Groups clients by campo3 with no sales join. Campo3 values whose clients never bought
        /// still get a key, and each client appears once under its campo3 entity. A campo3 entity
        /// with no clients is absent.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                              ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                              : _virtualDatabase!.ClientesCampos3
                                                                                                         join cliente in todasAsVendas
                                                                                                                        ? _virtualDatabase!.TodosClientes
                                                                                                                        : _virtualDatabase!.Clientes
                                                                                                                on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                         select new { clienteCampo3, cliente })
                                                                                                        .GroupBy(a => a.clienteCampo3)
                                                                                                        .Select(g => new { ClienteCampo3 = g.Key, Clientes = g.Select(x => x.cliente) })
                                                                                                        .ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.Clientes);
        /// <summary>
        /// Shortcut that passes false, so the ForaPeriodo collections are used.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetClientesPorEntidade(dataInicial, dataFinal, false);
        /// <summary>
        /// Keeps a client only through its in-range sales, so a client is repeated once per such
        /// sale. Example: a client with three sales in the range appears three times in its group.
        /// GetTotalPorEntidade still counts correctly because it applies Distinct to Campo3ID, but
        /// callers counting clients directly see the repeats.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                                               ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                                               : _virtualDatabase!.ClientesCampos3ForaPeriodo
                                                                                                                                       join cliente in todasAsVendas
                                                                                                                                                     ? _virtualDatabase!.TodosClientes
                                                                                                                                                     : _virtualDatabase!.ClientesForaPeriodo
                                                                                                                                               on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                                                       join venda in todasAsVendas
                                                                                                                                                     ? _virtualDatabase!.TodasVendas
                                                                                                                                                     : _virtualDatabase!.VendasForaPeriodo
                                                                                                                                               on cliente.ID equals venda.ClienteID
                                                                                                                                       where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                                                                                                                                       select new { clienteCampo3, cliente })
                                                                                                                                .GroupBy(a => a.clienteCampo3)
                                                                                                                                .Select(g => new { ClienteCampo3 = g.Key, Clientes = g.Select(x => x.cliente) })
                                                                                                                                .ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.Clientes);
        /// <summary>
        /// Uses the ForaPeriodo campo3 and client collections and joins them to the supplied sales.
        /// As in the dated overload, a client appears once per supplied sale, and clients with no
        /// supplied sale are left out.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = (from clienteCampo3 in _virtualDatabase.ClientesCampos3ForaPeriodo
                         join cliente in _virtualDatabase.ClientesForaPeriodo
                             on clienteCampo3.ID equals cliente.Campo3ID
                         join venda in vendas
                             on cliente.ID equals venda.ClienteID
                         select new { clienteCampo3, cliente })
                        .GroupBy(x => x.clienteCampo3)
                        .Select(g => new { ClienteCampo3 = g.Key, Clientes = g.Select(x => x.cliente) });

            return query.ToDictionary(x => x.ClienteCampo3 as Entidade, x => x.Clientes);
        }

        /// <summary>
        /// Shortcut that passes false to the flag overload.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);
        /// <summary>
        /// Takes the client groups of another filter element and, for each group, counts how many
        /// distinct Campo3ID values its clients carry. Example: a group whose clients have Campo3ID
        /// 4, 4 and 5 gets a total of 2, boxed as int. Groups come only from the filter's keys, so
        /// a key absent there is absent here.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) => elemento.GetClientesPorEntidade(todasAsVendas)
                                                                                                                           .Select(x => new
                                                                                                                           {
                                                                                                                               x.Key,
                                                                                                                               Total = x.Value.Select(cliente => cliente.Campo3ID).Distinct().Count()
                                                                                                                           })
                                                                                                                           .ToDictionary(x => x.Key, x => x.Total as object);
        /// <summary>
        /// Shortcut that passes false to the four-argument overload.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        /// <summary>
        /// Same distinct count, over the filter's clients that have sales in the inclusive date
        /// range. Clients repeated once per sale do not inflate the total because of Distinct.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => elemento.GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas)
                                                                                                                                                     .Select(x => new
                                                                                                                                                     {
                                                                                                                                                         x.Key,
                                                                                                                                                         Total = x.Value.Select(cliente => cliente.Campo3ID).Distinct().Count()
                                                                                                                                                     })
                                                                                                                                                     .ToDictionary(x => x.Key, x => x.Total as object);
        /// <summary>
        /// Same distinct count, over the filter's clients grouped from the supplied sale lists.
        /// Which clients are included is decided by that element's own GetClientesPorEntidade
        /// implementation.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => elemento.GetClientesPorEntidade(vendas, vendasProdutos)
                                                                                                                                                                  .Select(x => new
                                                                                                                                                                  {
                                                                                                                                                                      x.Key,
                                                                                                                                                                      Total = x.Value.Select(cliente => cliente.Campo3ID).Distinct().Count()
                                                                                                                                                                  })
                                                                                                                                                                  .ToDictionary(x => x.Key, x => x.Total as object);
        /// <summary>
        /// Shortcut that passes false, so the default collections are used.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() => GetQueryVendasProdutos(false);
        /// <summary>
        /// Returns one (entity, item) pair per join row without grouping or materializing. The
        /// joins therefore run again each time the result is enumerated, against the database
        /// content at that moment.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                                          ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                                          : _virtualDatabase!.ClientesCampos3
                                                                                                                          join cliente in todasAsVendas
                                                                                                                                        ? _virtualDatabase!.TodosClientes
                                                                                                                                        : _virtualDatabase!.Clientes
                                                                                                                              on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                                          join venda in todasAsVendas
                                                                                                                                        ? _virtualDatabase!.TodasVendas
                                                                                                                                        : _virtualDatabase!.Vendas
                                                                                                                              on cliente.ID equals venda.ClienteID
                                                                                                                          join vendaProduto in todasAsVendas
                                                                                                                                        ? _virtualDatabase!.TodasVendasProduto
                                                                                                                                        : _virtualDatabase!.VendasProduto
                                                                                                                              on venda.ID equals vendaProduto.VendaID
                                                                                                                          select new { clienteCampo3, venda, vendaProduto })
                                                                                                                             .Select(a => (a.clienteCampo3 as Entidade, a.vendaProduto));
        /// <summary>
        /// Shortcut that passes false, so the ForaPeriodo collections are used.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) => GetQueryVendasProdutos(dataInicial, dataFinal, false);
        /// <summary>
        /// Same flat pairs with the inclusive Emissao filter applied after the joins. Like the
        /// undated overload, it is evaluated lazily when enumerated.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                                                                         ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                                                                         : _virtualDatabase!.ClientesCampos3ForaPeriodo
                                                                                                                                                     join cliente in todasAsVendas
                                                                                                                                                                   ? _virtualDatabase!.TodosClientes
                                                                                                                                                                   : _virtualDatabase!.ClientesForaPeriodo
                                                                                                                                                             on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                                                                     join venda in todasAsVendas
                                                                                                                                                                   ? _virtualDatabase!.TodasVendas
                                                                                                                                                                   : _virtualDatabase!.VendasForaPeriodo
                                                                                                                                                             on cliente.ID equals venda.ClienteID
                                                                                                                                                     join vendaProduto in todasAsVendas
                                                                                                                                                                   ? _virtualDatabase!.TodasVendasProduto
                                                                                                                                                                   : _virtualDatabase!.VendasProdutoForaPeriodo
                                                                                                                                                             on venda.ID equals vendaProduto.VendaID
                                                                                                                     where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                                                                                                                     select new { clienteCampo3, venda, vendaProduto })
                                                                                                                     .Select(a => (a.clienteCampo3 as Entidade, a.vendaProduto));
        /// <summary>
        /// Pairs each supplied sale item with the campo3 entity of its sale's client, using the
        /// ForaPeriodo campo3 and client collections. Items whose sale or client cannot be matched
        /// are dropped.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => (from clienteCampo3 in _virtualDatabase.ClientesCampos3ForaPeriodo
                                                                                                                                                                           join cliente in _virtualDatabase.ClientesForaPeriodo
                                                                                                                                                                               on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                                                                                           join venda in vendas
                                                                                                                                                                               on cliente.ID equals venda.ClienteID
                                                                                                                                                                           join vendaProduto in vendasProdutos
                                                                                                                                                                               on venda.ID equals vendaProduto.VendaID
                                                                                                                                                                           select new { clienteCampo3, venda, vendaProduto })
                                                                                                                                                                           .Select(a => (a.clienteCampo3 as Entidade, a.vendaProduto));
        /// <summary>
        /// Shortcut that passes false, so ClientesCampos3 and Clientes are used.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() => GetQueryClientes(false);
        /// <summary>
        /// Produces one (entity, client) pair per client that has a campo3 match, with no sales
        /// involved, so clients without purchases are included.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) => (from clienteCampo3 in todasAsVendas
                                                                                                                             ? _virtualDatabase!.TodosClientesCampos3
                                                                                                                             : _virtualDatabase!.ClientesCampos3
                                                                                                          join cliente in todasAsVendas
                                                                                                                          ? _virtualDatabase!.TodosClientes
                                                                                                                          : _virtualDatabase!.Clientes
                                                                                                                    on clienteCampo3.ID equals cliente.Campo3ID
                                                                                                          select new { clienteCampo3, cliente })
                                                                                                          .Select(a => (a.clienteCampo3 as Entidade, a.cliente));
        /// <summary>
        /// Shortcut that passes false, so the ForaPeriodo collections are used.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal) => GetQueryClientes(dataInicial, dataFinal, false);
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Materializes the distinct IDs of clients with sales in the inclusive range before
            // joining. Example: client 10 with three sales in the range contributes the single ID
            // 10. Each client row can then match at most once, unlike GetClientesPorEntidade with
            // dates, which repeats a client per sale.
            var clientesIds = (todasAsVendas
                             ? _virtualDatabase!.TodasVendas
                             : _virtualDatabase!.VendasForaPeriodo)
                             .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                             .Select(x => x.ClienteID)
                             .Distinct()
                             .ToArray();

            // Joins clients to the precomputed ID array, so only buyers within the range remain.
            // The array is fixed at call time, while the returned sequence is still evaluated
            // lazily when enumerated.
            var query = (from clienteCampo3 in todasAsVendas
                         ? _virtualDatabase!.TodosClientesCampos3
                         : _virtualDatabase!.ClientesCampos3ForaPeriodo
                         join cliente in todasAsVendas
                         ? _virtualDatabase!.TodosClientes
                         : _virtualDatabase!.ClientesForaPeriodo
                             on clienteCampo3.ID equals cliente.Campo3ID
                         join clienteID in clientesIds
                             on cliente.ID equals clienteID
                         select new { clienteCampo3, cliente })
                         .Select(a => (a.clienteCampo3 as Entidade, a.cliente));

            return query;
        }
        /// <summary>
        /// Same approach as the dated overload, except that the client IDs come from the supplied
        /// sales instead of a date filter.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Distinct removes repeat buyers. For example, sales from clients 3, 3 and 8 give the
            // array [3, 8], so each matching client yields a single pair.
            var clientesIds = vendas.Select(x => x.ClienteID).Distinct().ToArray();

            // Uses the ForaPeriodo campo3 and client collections. A supplied sale whose client is
            // absent from them produces no pair.
            var query = (from clienteCampo3 in _virtualDatabase!.ClientesCampos3ForaPeriodo
                         join cliente in _virtualDatabase!.ClientesForaPeriodo
                             on clienteCampo3.ID equals cliente.Campo3ID
                         join clienteID in clientesIds
                             on cliente.ID equals clienteID
                         select new { clienteCampo3, cliente })
                         .Select(a => (a.clienteCampo3 as Entidade, a.cliente));

            return query;
        }

        /// <summary>
        /// Maps each sale's Emissao to a period with the caller's getPeriodo, called once per
        /// sale-client pair, then counts the distinct Campo3ID values per period. Example: January
        /// sales from clients with Campo3ID 2, 2 and 3 give January a total of 2. Periods with no
        /// sales get no key. Periodo equality decides which dates fall into the same group.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) => (from venda in _virtualDatabase.Vendas
                                                                                                      join cliente in _virtualDatabase.Clientes
                                                                                                          on venda.ClienteID equals cliente.ID
                                                                                                      select new { venda, cliente })
                                                                                                      .GroupBy(a => getPeriodo(a.venda.Emissao))
                                                                                                      .Select(g => new { Periodo = g.Key, Campo3 = g.Select(x => x.cliente.Campo3ID).Distinct().Count() })
                                                                                                      .ToDictionary(x => x.Periodo, x => x.Campo3 as object);
        /// <summary>
        /// Same per-period distinct count over the ForaPeriodo sales and clients, restricted to
        /// sales whose Emissao lies within the inclusive range.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) => (from venda in _virtualDatabase.VendasForaPeriodo
                                                                                                                                                join cliente in _virtualDatabase.ClientesForaPeriodo
                                                                                                                                                    on venda.ClienteID equals cliente.ID
                                                                                                                                                where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                                                                                                                                                select new { venda, cliente })
                                                                                                                                                            .GroupBy(a => getPeriodo(a.venda.Emissao))
                                                                                                                                                            .Select(g => new { Periodo = g.Key, Campo3 = g.Select(x => x.cliente.Campo3ID).Distinct().Count() })
                                                                                                                                                            .ToDictionary(x => x.Periodo, x => x.Campo3 as object);
        /// <summary>
        /// Same per-period count over the supplied sales, matched to ClientesForaPeriodo. A sale
        /// whose client is not found there is not counted in any period.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) => (from venda in vendas
                                                                                                                                                          join cliente in _virtualDatabase.ClientesForaPeriodo
                                                                                                                                                              on venda.ClienteID equals cliente.ID
                                                                                                                                                          select new { venda, cliente })
                                                                                                                                                          .GroupBy(a => getPeriodo(a.venda.Emissao))
                                                                                                                                                          .Select(g => new { Periodo = g.Key, Campo3 = g.Select(x => x.cliente.Campo3ID).Distinct().Count() })
                                                                                                                                                          .ToDictionary(x => x.Periodo, x => x.Campo3 as object);

        public string GetAjudaTotal(double total)
        {
            // Only an exact total of 1 picks the singular form, so 0 and 2 both read in the
            // plural.
            string nome = total != 1 ? NomePlural : NomeSingular;

            // Formats the total with N0 and lowercases the chosen name. For example, a total of 3
            // renders "Houve vendas para 3 " followed by the lowercased plural and "no período.".
            return $"Houve vendas para {FormatoTotal(total)} {nome.ToLower()} no período.";
        }
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // Same singular/plural rule as GetAjudaTotal, applied to the average value.
            string nome = total != 1 ? NomePlural : NomeSingular;

            // Uses the two-decimal formatter, so an average of 1.5 appears as "1.50" under en-US,
            // followed by the lowercased plural and the period name.
            return $"Há vendas para {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
        }
        /// <summary>
        /// Returns an empty string, so no per-client average help text is offered for this element.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total) => "";
    }
}
