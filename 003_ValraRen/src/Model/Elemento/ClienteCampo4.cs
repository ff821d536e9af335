using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Keeps no state besides the database reference, so each call recomputes its result from the
    /// current collections; the methods that return IEnumerable queries are read only when they are
    /// enumerated.
    /// </summary>
    public class ClienteCampo4 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Set once in the constructor and read by every member; the class never replaces it or
        /// writes to it.
        /// </summary>
        private readonly ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;

        /// <summary>
        /// TipoBanco always returns a value here, so in practice the name always comes from the
        /// database description for eTipo.ClienteCampo4 and the empty-string branch is not reached.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";
        /// <summary>
        /// Looked up in the application resources on every read; FindResource throws if the key is
        /// missing, and the cast throws if the resource is not of the expected type.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeCampoCliente4");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeCampoCliente4");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public eTipo? TipoBanco => eTipo.ClienteCampo4;

        public ValraRen.Views.Controls.PopupSelecao.eTipoSelecao TipoElemento => ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.ClienteCampo4;

        /// <summary>
        /// "N0" rounds to no decimals and adds the current culture's group separators, for example
        /// 1234.6 becomes "1,235" under en-US.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => { return valor.ToString("N0"); };

        /// <summary>
        /// "N2" keeps two decimals, for example 2.5 becomes "2.50" under en-US.
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => { return valor.ToString("N2"); };
        /// <summary>
        /// Integer type, because every total this class produces is a count of distinct entities.
        /// </summary>
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeCliente;

        /// <summary>
        /// Evaluated on every read; First throws InvalidOperationException if Tipos has no entry
        /// whose TipoColuna is ClienteCampo4.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ClienteCampo4).Ativo;

        public bool RankingInvertido => false;
        public string Descricao => "Informação atrelada ao cliente";
        /// <summary>
        /// The short label is the same text as the plural name.
        /// </summary>
        public string Sigla => NomePlural;

        public ClienteCampo4(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<ValraRen.VirtualDatabase.DataModel.Entidade> GetEntidades(bool todasAsVendas)
        {
            IEnumerable<ValraRen.VirtualDatabase.DataModel.ClienteCampo4> resultado;
            if (todasAsVendas == false)
                resultado = _virtualDatabase.ClientesCampos4;
            else
                resultado = _virtualDatabase.TodosClientesCampos4;
            return resultado;
        }

        /// <summary>
        /// Counts every entry of ClientesCampos4 whether or not it has any sale, unlike the
        /// overloads below, which count only entities reached through sales.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.ClientesCampos4.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Counts the distinct Campo4ID values of clients that have at least one sale dated in the
        /// range. Because the joins are inner, clients without sales and sales whose ClienteID
        /// matches no client add nothing.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientes = todasAsVendas == false ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var vendas = todasAsVendas == false ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            // The join yields one row per sale, so a client with three sales in the range appears
            // three times before Distinct. Two clients with Campo4ID 4, one of them with three
            // sales, still count as 1.
            return clientes.Join(
                    vendas,
                    cliente => cliente.ID,
                    venda => venda.ClienteID,
                    (cliente, venda) => new { cliente, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.cliente.Campo4ID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// Counts distinct Campo4ID over the given sales, with no date filter; a sale whose client
        /// is not in ClientesForaPeriodo drops out. For example, sales by clients with Campo4ID 2,
        /// 2 and 5 give 2.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => cliente.Campo4ID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// The options object chooses the sale, client and ClienteCampo4 tables. The result maps
        /// each entity to its sales through its clients, and an entity with no clients or no sales
        /// is absent from the dictionary, not mapped to an empty list.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            var vendas = options.GetTabelaVendas(_virtualDatabase);
            var clientes = options.GetTabela<ValraRen.VirtualDatabase.DataModel.Cliente>(_virtualDatabase);

            return options.GetTabela<ValraRen.VirtualDatabase.DataModel.ClienteCampo4>(_virtualDatabase)
                .Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, venda }
                )
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    Vendas = g.Select(x => x.venda)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosClientesCampos4
                .Join(
                    _virtualDatabase.TodosClientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, venda }
                )
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    Vendas = g.Select(x => x.venda)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Extends the chain one step to sale products, so each product line appears under the
        /// entity of the client who made its sale; sales without product lines and entities without
        /// any line add no entry.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            // The flag chooses between two sets of collections, and the same choice is applied to
            // entities, clients, sales and products, so all four always come from the same set.
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4 : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var clientesCc4 = clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                );
            var vendas = todasAsVendas == false ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            var clientesCc4Vendas = clientesCc4.Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, a.cliente, venda }
                );
            var vendasProds = todasAsVendas == false ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            // The match is on VendaID: a sale with five product lines contributes five rows to its
            // entity's group.
            return clientesCc4Vendas.Join(
                    vendasProds,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo4, a.cliente, a.venda, vendaProduto }
                )
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    VendasProdutos = g.Select(x => x.vendaProduto)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same chain as the overload above, but over the ForaPeriodo collections when the flag is
        /// false, and with the date test applied after the product join, so every line of a sale
        /// dated in the range is kept.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4ForaPeriodo : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var clientesCc4 = clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                );
            var vendas = todasAsVendas == false ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            var clientesCc4Vendas = clientesCc4.Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, a.cliente, venda }
                );
            var vendasProds = todasAsVendas == false ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;
            return clientesCc4Vendas.Join(
                    vendasProds,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo4, a.cliente, a.venda, vendaProduto }
                ).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    VendasProdutos = g.Select(x => x.vendaProduto)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosClientesCampos4
                .Join(
                    _virtualDatabase.TodosClientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, a.cliente, venda }
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo4, a.cliente, a.venda, vendaProduto }
                )
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    VendasProdutos = g.Select(x => x.vendaProduto)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4 : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var clientesCc4 = clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                );
            var vendas = todasAsVendas == false ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            return clientesCc4.Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, venda }
                )
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    Vendas = g.Select(x => x.venda)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same grouping over the ForaPeriodo collections when the flag is false, keeping only
        /// sales whose Emissao lies in the inclusive range; an entity whose clients have no sale in
        /// the range is left out.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4ForaPeriodo : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var clientesCc4 = clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                );
            var vendas = todasAsVendas == false ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            return clientesCc4.Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    Vendas = g.Select(x => x.venda)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Needs no sales: every client whose Campo4ID matches an entity's ID is listed under that
        /// entity, and entities with no clients are absent.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4 : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            return clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                )
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    Clientes = g.Select(x => x.cliente)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Unlike the overload above, a client is listed only if it has a sale in the inclusive
        /// range, and it is repeated once per such sale. A client with three sales in the range
        /// appears three times, which is why GetTotalPorEntidade applies Distinct.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4ForaPeriodo : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var clientesCc4 = clientesCampo4.Join(
                clientes,
                clienteCampo4 => clienteCampo4.ID,
                cliente => cliente.Campo4ID,
                (clienteCampo4, cliente) => new { clienteCampo4, cliente }
            );
            var vendas = todasAsVendas == false ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            return clientesCc4.Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, a.cliente, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    Clientes = g.Select(x => x.cliente)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.Clientes);
        }

        /// <summary>
        /// Reads the ForaPeriodo entities and clients and keeps clients that own at least one of
        /// the given sales, with no date filter; as above, a client is repeated once per matching
        /// sale.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.ClientesCampos4ForaPeriodo
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, a.cliente, venda }
                )
                .GroupBy(a => a.clienteCampo4)
                .Select(g => new
                {
                    ClienteCampo4 = g.Key,
                    Clientes = g.Select(x => x.cliente)
                })
                .ToDictionary(x => (Entidade)x.ClienteCampo4, x => x.Clientes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// Groups by the other element's entities, not by this class's own. For each entity it
        /// counts the distinct Campo4ID values among that entity's clients, for example clients
        /// with Campo4ID 1, 1 and 2 give 2, boxed as an object.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // Entities missing from the other element's client map are missing here too; they do
            // not appear with 0.
            return elemento.GetClientesPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    ClientesCampos4 = x.Value.Select(cliente => cliente.Campo4ID).Distinct().Count()
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos4);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same count over clients who bought in the range; Distinct removes both the repeats
        /// caused by several sales and clients who share a Campo4ID.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    ClientesCampos4 = x.Value.Select(cliente => cliente.Campo4ID).Distinct().Count()
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos4);
        }

        /// <summary>
        /// Same count over the clients that the other element links to the given sales.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetClientesPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    Elemento = x.Key,
                    ClientesCampos4 = x.Value.Select(cliente => cliente.Campo4ID).Distinct().Count()
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos4);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Returns an unevaluated query of (entity, product line) pairs, one per line of each sale;
        /// the collections are read only when the caller enumerates it, and again on every
        /// enumeration.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4 : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var clientesCc4 = clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                );
            var vendas = todasAsVendas == false ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            var clientesCc4Vendas = clientesCc4.Join(
                vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { a.clienteCampo4, a.cliente, venda }
            );
            var vendasProds = todasAsVendas == false ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;
            return clientesCc4Vendas.Join(
                    vendasProds,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo4, a.cliente, a.venda, vendaProduto }
                )
                .Select(a => ((Entidade)a.clienteCampo4, vendaProduto: a.vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Deferred like the overload above, over the ForaPeriodo collections when the flag is
        /// false, keeping lines whose sale's Emissao lies in the inclusive range.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4ForaPeriodo : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var clientesCc4 = clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                );
            var vendas = todasAsVendas == false ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            var clientesCc4Vendas = clientesCc4.Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, a.cliente, venda }
                );
            var vendasProds = todasAsVendas == false ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;
            return clientesCc4Vendas.Join(
                    vendasProds,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo4, a.cliente, a.venda, vendaProduto }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => ((Entidade)a.clienteCampo4, vendaProduto: a.vendaProduto));
        }

        /// <summary>
        /// Pairs each given product line with its entity through the given sales and the
        /// ForaPeriodo clients and entities, with no date filter; lines of sales not in vendas are
        /// dropped.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.ClientesCampos4ForaPeriodo.Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                )
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new { a.clienteCampo4, a.cliente, venda }
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.clienteCampo4, a.cliente, a.venda, vendaProduto }
                )
                .Select(a => ((Entidade)a.clienteCampo4, vendaProduto: a.vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        /// <summary>
        /// One pair for each client whose Campo4ID matches an entity, with no sales needed; the
        /// query stays deferred.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4 : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            return clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => ((Entidade)clienteCampo4, cliente: cliente)
                );
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The client IDs with a sale in the range are collected at call time by ToArray, while the
        /// joins stay deferred. Distinct makes a client with several sales in the range appear
        /// once, unlike GetClientesPorEntidade, which repeats it per sale.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var vendas = todasAsVendas == false ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            var clientesIDs = vendas
                .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                .Select(x => x.ClienteID)
                .Distinct()
                .ToArray();

            var clientesCampo4 = todasAsVendas == false ? _virtualDatabase.ClientesCampos4ForaPeriodo : _virtualDatabase.TodosClientesCampos4;
            var clientes = todasAsVendas == false ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            return clientesCampo4.Join(
                    clientes,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                )
                .Join(
                    clientesIDs,
                    a => a.cliente.ID,
                    clienteID => clienteID,
                    (a, clienteID) => ((Entidade)a.clienteCampo4, a.cliente)
                );
        }

        /// <summary>
        /// Same as above, but the client IDs come from every given sale with no date test; those
        /// IDs are collected when this method is called, not when the result is enumerated.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var clientesIDs = vendas.Select(x => x.ClienteID).Distinct().ToArray();
            return _virtualDatabase.ClientesCampos4ForaPeriodo
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    clienteCampo4 => clienteCampo4.ID,
                    cliente => cliente.Campo4ID,
                    (clienteCampo4, cliente) => new { clienteCampo4, cliente }
                )
                .Join(
                    clientesIDs,
                    a => a.cliente.ID,
                    clienteID => clienteID,
                    (a, clienteID) => ((Entidade)a.clienteCampo4, a.cliente)
                );
        }

        /// <summary>
        /// Counts distinct Campo4ID values per period over all sales and their clients. For
        /// example, if January holds sales by clients with Campo4ID 2, 2 and 7, it maps to 2; a
        /// Campo4ID counts again in every period where it has a sale.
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
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.cliente.Campo4ID)
                .Select(g => new { Periodo = g.Key, Campo4 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo4);
        }

        /// <summary>
        /// Applies the inclusive date filter before grouping, so only periods holding a sale in the
        /// range appear, with counts from the ForaPeriodo collections.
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
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.cliente.Campo4ID)
                .Select(g => new { Periodo = g.Key, Campo4 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo4);
        }

        /// <summary>
        /// Groups only the caller's sales, matched against ClientesForaPeriodo; sales whose client
        /// is not found there do not count toward any period.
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
                .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.cliente.Campo4ID)
                .Select(g => new { Periodo = g.Key, Campo4 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo4);
        }

        /// <summary>
        /// Exact comparison with 1: a total of 1 uses the singular name, while 0 or 1.5 use the
        /// plural. The lowercased name follows the number as formatted by FormatoTotal, in a
        /// sentence saying there were sales for that many in the period.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            string nome = (total != 1 ? NomePlural : NomeSingular);
            return $"Houve vendas para {FormatoTotal(total)} {nome.ToLower()} no período.";
        }

        /// <summary>
        /// Same choice of singular or plural with FormatoMedia's two decimals, so 1 reads "1.00"
        /// under en-US; the sentence gives that average per nomePeriodo.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            string nome = (total != 1 ? NomePlural : NomeSingular);
            return $"Há vendas para {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }
    }
}
