using ValraRen.Views.Controls.PopupSelecao;
using System.Windows;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento
{
    public class Representante : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Shared by every property and query below; each call reads the database's current
        /// collections, so results follow whatever state the database holds at call time.
        /// </summary>
        readonly Database _virtualDatabase;

        /// <summary>
        /// TipoBanco is fixed to Representante in this class, so the empty-string branch is not
        /// reached here and the name always comes from the database's type description.
        /// </summary>
        public string NomeSingular => TipoBanco is not null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

        public string NomePlural => TipoBanco is not null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// FindResource throws if the key is missing from the application resources, and the cast
        /// throws if the resource is not an ImageSource.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeRepresentantes");

        /// <summary>
        /// Same lookup rules as Icone: a missing key or a resource of another type throws rather
        /// than returning null.
        /// </summary>
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeRepresentantes");

        public bool PermiteHistorico => true;

        public bool PermiteFiltroDados => true;

        /// <summary>
        /// Non-null here, which is what lets NomeSingular and NomePlural always query the database.
        /// </summary>
        public eTipo? TipoBanco => eTipo.Representante;

        public eTipoSelecao TipoElemento => eTipoSelecao.Representante;

        /// <summary>
        /// N0 rounds to a whole number with group separators in the current culture, for example
        /// 1234.6 becomes "1,235" under an English culture.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => $"{valor:N0}";

        /// <summary>
        /// N2 keeps two decimals, so an average of 2.5 salespeople renders as "2.50" under an
        /// English culture.
        /// </summary>
        public Func<double, string> FormatoMedia => valor => $"{valor:N2}";

        /// <summary>
        /// The totals are counts of distinct salesperson IDs, so they are whole numbers even though
        /// GetTotal returns them as double and GetTotalPorEntidade boxes them as int.
        /// </summary>
        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDePedido;

        /// <summary>
        /// First throws InvalidOperationException if the database has no type entry whose
        /// TipoColuna is Representante; otherwise access follows that entry's Ativo flag.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Representante).Ativo;

        public bool RankingInvertido => false;

        public string Descricao => "Vendedor responsável pelo pedido";

        /// <summary>
        /// Reuses the plural display name, so it inherits the same database lookup.
        /// </summary>
        public string Sigla => NomePlural;

        public Representante(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.Representantes;
        }

        /// <summary>
        /// Counts salesperson entities in Representantes, not sales, so a salesperson with no sales
        /// still counts and one with many sales counts once.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.Representantes.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Counts distinct RepresentanteID values among sales dated within the range, both ends
        /// included. Example: sales on the first and last day by IDs 3, 3 and 8 give 2. With false
        /// the source is VendasForaPeriodo, not Vendas.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
           return (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo)
                .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                .Select(x => x.RepresentanteID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// Counts distinct RepresentanteID values in the given sales only; an empty list gives 0.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.Select(x => x.RepresentanteID).Distinct().Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Builds the map in two inner joins: salesperson to sale on RepresentanteID, then sale to
        /// sale item on VendaID. Every collection comes from the same "all" or current family
        /// chosen by the flag.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.Representantes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            // A sale whose RepresentanteID matches no salesperson in the chosen table is dropped
            // here, along with all of its items.
            var vendasComRepresentante = representantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => (representante, venda)
                );

            var vendasProdutosSource = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            // Grouping on the salesperson object and converting with ToDictionary uses the same
            // default equality, so each group key is distinct and ToDictionary cannot hit a
            // duplicate key. Salespeople whose sales have no items get no entry.
            return vendasComRepresentante
                .Join(
                    vendasProdutosSource,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => (a.representante, vendaProduto)
                )
                .GroupBy(a => a.representante, a => a.vendaProduto)
                .Select(g => new { Representante = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Representante, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// With false this uses the ForaPeriodo salesperson, sale and item collections, then
        /// applies the date range itself rather than relying on the current period.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.RepresentantesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var vendasComRepresentante = representantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => (representante, venda)
                );

            var vendasProdutosSource = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            // The sale is carried through the second join only so its Emissao can be tested; the
            // range is inclusive, so a sale dated exactly on dataFinal is kept.
            return vendasComRepresentante
                .Join(
                    vendasProdutosSource,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => (a.representante, a.venda, vendaProduto)
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.representante, a => a.vendaProduto)
                .Select(g => new
                {
                    Representante = g.Key,
                    VendasProdutos = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.Representante, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosRepresentantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => (representante, venda)
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => (a.representante, vendaProduto)
                )
                .GroupBy(a => a.representante, a => a.vendaProduto)
                .Select(g => new { Representante = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Representante, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Joins salesperson to sale, then sale to customer on ClienteID, using the "all" or
        /// current collections as the flag chooses.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.Representantes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var vendasComRepresentante = representantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => (representante, venda)
                );

            var clientesSource = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            // No deduplication happens here: a customer appears once per linking sale, so three
            // sales from the same salesperson to one customer list that customer three times.
            return vendasComRepresentante
                .Join(
                    clientesSource,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a.representante, cliente }
                )
                .GroupBy(a => a.representante, a => a.cliente)
                .Select(g => new
                {
                    Representante = g.Key,
                    Clientes = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.Representante, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Uses the ForaPeriodo salesperson, sale and customer tables when false, and filters by
        /// sale date after both joins; customers repeat once per sale in range, as in the other
        /// overloads.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.RepresentantesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var vendasComRepresentante = representantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => (representante, venda)
                );

            var clientesSource = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            return vendasComRepresentante
                .Join(
                    clientesSource,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a.representante, a.venda, cliente })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.representante, a => a.cliente)
                .Select(g => new
                {
                    Representante = g.Key,
                    Clientes = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.Representante, x => x.Clientes);
        }

        /// <summary>
        /// Salespeople and customers come from the ForaPeriodo tables whatever the given sales are,
        /// so a sale whose salesperson or customer is missing from those tables is dropped;
        /// customers repeat per sale.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.RepresentantesForaPeriodo
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => new {representante, venda})
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a.representante, cliente })
                .GroupBy(a => a.representante, a => a.cliente)
                .Select(g => new
                {
                    Representante = g.Key,
                    Clientes = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.Representante, x => x.Clientes);
        }

        /// <summary>
        /// The options object decides which sales table and which salesperson table are read; this
        /// method only joins them and groups sales under each salesperson.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            var vendas = options.GetTabelaVendas(_virtualDatabase);

            // Salespeople with no sales in the chosen table get no entry, since the join is inner.
            return options
                .GetTabela<VirtualDatabase.DataModel.Representante>(_virtualDatabase)
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => new {representante, venda}
                )
                .GroupBy(a => a.representante, a => a.venda)
                .Select(g => new { Representante = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Representante, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.Representantes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            return representantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => new { representante, venda }
                )
                .GroupBy(a => a.representante, a => a.venda)
                .Select(g => new { Representante = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Representante, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The date filter runs after the join, so the salesperson table sets who can match and the
        /// inclusive date range sets which of their sales are kept.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.RepresentantesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            return representantes
                .Join(
                    vendas, 
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => new { representante, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.representante, a => a.venda)
                .Select(g => new { Representante = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Representante, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosRepresentantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => new { representante, venda }
                )
                .GroupBy(a => a.representante, a => a.venda)
                .Select(g => new { Representante = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Representante, x => x.Vendas);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// Inverts the viewpoint: another element supplies its own sales per entity, and this
        /// counts how many distinct salespeople made those sales. Example: a product entity sold in
        /// four sales by salespeople 2, 2, 5 and 9 maps to 3.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // Entities missing from the other element's map are missing here too; each value is an
            // int boxed as object.
            return elemento.GetVendasPorEntidade(todasAsVendas).Select(x => new
                {
                    Elemento = x.Key,
                    Representantes = x.Value.Select(venda => venda.RepresentanteID).Distinct().Count()
                }).ToDictionary(x => x.Elemento, x => (object)x.Representantes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same count as the boolean overload, but the other element selects its sales through its
        /// own date-range overload.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x => new
            {
                Elemento = x.Key,
                Representantes = x.Value.Select(venda => venda.RepresentanteID).Distinct().Count()
            }).ToDictionary(x => x.Elemento, x => (object)x.Representantes);
        }

        /// <summary>
        /// Passes the caller's lists straight to the other element, so which sales count depends
        /// entirely on that element's explicit-list overload.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetVendasPorEntidade(vendas, vendasProdutos).Select(x => new
            {
                Elemento = x.Key,
                Representantes = x.Value.Select(venda => venda.RepresentanteID).Distinct().Count()
            }).ToDictionary(x => x.Elemento, x => (object)x.Representantes);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Returns a lazy query of (salesperson, item) rows, one per item; nothing runs until the
        /// caller enumerates it, and each enumeration reads the database collections again.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.Representantes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var vendasComRepresentante = representantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => new { representante, venda }
                );

            var vendasProdutosSource = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            // Items of sales with no matching salesperson are dropped by the inner joins, the same
            // way as in GetVendasProdutosPorEntidade.
            return vendasComRepresentante
                .Join(
                    vendasProdutosSource,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => ((Entidade)a.representante, vendaProduto)
                );
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Builds the same row shape from the ForaPeriodo tables when false, keeping rows whose
        /// sale date is within the inclusive range.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.RepresentantesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var vendasComRepresentante = representantes
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => new {representante, venda}
                );

            var vendasProdutosSource = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            return vendasComRepresentante
                .Join(
                    vendasProdutosSource,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => new { a.representante, a.venda, vendaProduto }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => ((Entidade)a.representante, a.vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.RepresentantesForaPeriodo
                .Join(
                    vendas,
                    representante => representante.ID,
                    venda => venda.RepresentanteID,
                    (representante, venda) => new {representante, venda}
                )
                .Join(
                    vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => ((Entidade)a.representante, vendaProduto)
                );
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        /// <summary>
        /// Returns a lazy query of distinct (salesperson, customer) pairs, re-evaluated on every
        /// enumeration.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.Representantes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var vendasComRepresentante =
                representantes
                    .Join(
                        vendas,
                        representante => representante.ID,
                        venda => venda.RepresentanteID,
                        (representante, venda) => new { representante, venda });

            var clientesSource = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            // The anonymous-type key compares its two members by their own equality, so repeated
            // sales between the same salesperson and customer collapse into one pair.
            var query =
                vendasComRepresentante
                    .Join(
                        clientesSource,
                        a => a.venda.ClienteID,
                        cliente => cliente.ID,
                        (a, cliente) => new { a.representante, cliente }
                    )
                    .GroupBy(a => new { a.representante, a.cliente })
                    .Select(g => ((Entidade)g.Key.representante, g.Key.cliente));

            return query;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Like the other overloads, grouping by the pair keeps each (salesperson, customer) pair
        /// once, however many sales in the range link them.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var representantes = todasAsVendas ? _virtualDatabase.TodosRepresentantes : _virtualDatabase.RepresentantesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var vendasComRepresentante =
                representantes
                    .Join(
                        vendas,
                        representante => representante.ID,
                        venda => venda.RepresentanteID,
                        (representante, venda) => new { representante, venda });

            var clientesSource = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            // The date filter runs before grouping, so a pair is produced only when at least one
            // sale linking them falls in the range.
            var query =
                vendasComRepresentante
                    .Join(
                        clientesSource,
                        a => a.venda.ClienteID,
                        cliente => cliente.ID,
                        (a, cliente) => new { a.representante, a.venda, cliente }
                    )
                    .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                    .GroupBy(a => new { a.representante, a.cliente })
                    .Select(g => ((Entidade)g.Key.representante, g.Key.cliente));

            return query;
        }

        /// <summary>
        /// Uses the ForaPeriodo salesperson and customer tables whatever period the given sales cover,
        /// and deduplicates pairs like the parameterless overload.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Lazy like the other overloads; the given item list does not affect which pairs
            // appear.
            var query =
                _virtualDatabase.RepresentantesForaPeriodo
                    .Join(
                        vendas,
                        representante => representante.ID,
                        venda => venda.RepresentanteID,
                        (representante, venda) => new { representante, venda })
                    .Join(
                        _virtualDatabase.ClientesForaPeriodo,
                        a => a.venda.ClienteID,
                        cliente => cliente.ID,
                        (a, cliente) => new { a.representante, cliente }
                    )
                    .GroupBy(a => new { a.representante, a.cliente })
                    .Select(g => ((Entidade)g.Key.representante, g.Key.cliente));

            return query;
        }

        /// <summary>
        /// getPeriodo maps each sale's emission date to a bucket, and each bucket counts distinct
        /// salespeople. Example: January sales by IDs 5, 5 and 7 give January 2. Periods with no
        /// sales in Vendas get no entry.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas
                .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.RepresentanteID)
                .Select(g => new { Periodo = g.Key, Representantes = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Representantes);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Reads VendasForaPeriodo and keeps the inclusive date range before bucketing, so
            // buckets at the range edges count only their in-range sales.
            return _virtualDatabase.VendasForaPeriodo
                .Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
                .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.RepresentanteID)
                .Select(g => new { Periodo = g.Key, Representantes = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Representantes);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Buckets only the given sales; the result depends on Periodo equality, since equal
            // periods returned by getPeriodo merge into one key.
            return vendas
                .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.RepresentanteID)
                .Select(g => new { Periodo = g.Key, Representantes = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Representantes);
        }
        
        public string GetAjudaTotal(double total)
        {
            // Only a total of exactly 1 takes the singular form; 0, 1.5 and 2 all take the plural.
            var nome = total == 1 ? NomeSingular : NomePlural;
            return $"{FormatoTotal(total)} {nome.ToLower()} realizaram vendas no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // The same singular rule applies to the average, so an average of 1.0 uses the
            // singular while 1.25 uses the plural; this sentence keeps the name's original case.
            var nome = total == 1 ? NomeSingular : NomePlural;
            return $"As vendas são realizadas, em média, por {FormatoMedia(total)} {nome} por {nomePeriodo}.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            // The average is formatted with two decimals and the name is lowercased, as in
            // GetAjudaTotal.
            var nome = total == 1 ? NomeSingular : NomePlural;
            return $"Cada cliente compra, em média, de {FormatoMedia(total)} {nome.ToLower()}.";
        }
    }
}
