using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Holds no state besides the database reference, so every call recomputes from whatever the
    /// database collections contain at that moment.
    /// </summary>
    public class Produto : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Set once in the constructor and read by every query and by both name properties.
        /// </summary>
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;

        // IElemento

        public string NomeSingular => TipoBanco is not null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        /// <summary>
        /// TipoBanco always returns a value in this class, so NomeSingular and NomePlural always
        /// come from the database's type description lookups.
        /// </summary>
        public string NomePlural => TipoBanco is not null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// FindResource throws if the key is not in the application's resources, and the cast
        /// throws if the resource is not an ImageSource.
        /// </summary>
        public ImageSource Icone => (ImageSource)App.Current.FindResource("IconeProdutos");
        /// <summary>
        /// Uses the same lookup as Icone; the resource must be a SolidColorBrush or the cast
        /// throws.
        /// </summary>
        public SolidColorBrush Cor => (SolidColorBrush)App.Current.FindResource("CorIconeProdutos");

        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        /// <summary>
        /// This fixed type is what NomeSingular and NomePlural pass to the database description
        /// lookups.
        /// </summary>
        public Cyreren.Services.Model.eTipo? TipoBanco => Cyreren.Services.Model.eTipo.Produto;
        public eTipoSelecao TipoElemento => eTipoSelecao.Produto;

        /// <summary>
        /// N0 adds group separators, drops decimals and rounds using the current culture, so 1234.6
        /// renders as "1,235" under en-US.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);
        /// <summary>
        /// N2 keeps two decimals, so an average of 2.5 renders as "2.50" under en-US.
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);
        /// <summary>
        /// Every total this class produces is a count of products or product IDs, which matches the
        /// integral type reported here even though the methods return double.
        /// </summary>
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Produto;

        public bool PossuiAcesso => true;
        public bool RankingInvertido => false;

        public string Descricao => "Produto";
        /// <summary>
        /// Reuses the plural description, so it depends on the database lookup just as NomePlural
        /// does.
        /// </summary>
        public string Sigla => NomePlural; 

        public Produto(Database virtualDatabase)
        {
            // No null check is made, so every query and both name properties dereference this
            // reference directly.
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
        }

        public double GetTotal()
        {
            // Counts the entries of the Produtos collection directly, without consulting any sale
            // or sale item data.
            return _virtualDatabase.Produtos.Count();
        }
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false, so the range is applied to VendasForaPeriodo and
            // VendasProdutoForaPeriodo.
            return GetTotal(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Counts distinct product IDs among items whose sale's Emissao falls between dataInicial
        /// and dataFinal, with both ends inclusive. Example: sale A on day 5 has items for products
        /// 1 and 2, sale B on day 6 has product 2, and sale C on day 9 has product 3. A range of
        /// days 5 to 6 leaves {1, 2}, so the result is 2. If dataInicial is later than dataFinal,
        /// no row passes and the result is 0.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Sales and items switch together, so both come either from the Todas* pair or from
            // the *ForaPeriodo pair.
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            // The join yields one row per sale item, so Distinct is what stops a product sold in
            // many items from being counted more than once. Items whose VendaID matches no sale in
            // the chosen set are dropped by the inner join.
            return vendas
                .Join(vendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.vendaProduto.ProdutoID)
                .Distinct()
                .Count();
        }

        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Counts distinct ProdutoID values in the given items, so items for products 4, 4 and
            // 5 give 2, and an empty list gives 0.
            return vendasProdutos.Select(x => x.ProdutoID).Distinct().Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            // Passes false, reading Produtos and VendasProduto with no date filter.
            return GetVendasProdutosPorEntidade(false);
        }
        /// <summary>
        /// Groups sale items under their product. Because the join is inner, only products with at
        /// least one matching item become keys. Items whose ProdutoID is not in the chosen product
        /// set are dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            // Example: product 3 with items i1 and i2, and product 8 with no items, give a single
            // key, product 3, mapped to [i1, i2].
            return produtos
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto })
                .GroupBy(x => x.produto, x => x.vendaProduto)
                .Select(g => new { Produto = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false, so products, items and sales all come from the *ForaPeriodo
            // collections.
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Works like the undated grouping but keeps only items whose sale has an Emissao in the
        /// inclusive range. The extra join with sales is needed because an item carries only
        /// VendaID, while the date lives on the sale.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // With todasAsVendas false, an item whose product is missing from ProdutosForaPeriodo
            // is lost even if its sale is in range.
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            // This is only a deferred query; nothing is enumerated until ToDictionary runs below.
            var produtoVendasProdutos = produtos.Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // The date filter runs after both joins. A product whose items all fall outside the
            // range gets no group, so it is absent from the result rather than mapped to an empty
            // sequence.
            return produtoVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.produto, a => a.vendaProduto)
                .Select(g => new { Produto = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.VendasProdutos);
        }
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosProdutos
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda})
                .GroupBy(a => a.produto, a => a.vendaProduto)
                .Select(g => new { Produto = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.VendasProdutos);
        }


        // Venda

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            // The options object chooses the sale and item tables, and also the product table
            // below, in place of a todasAsVendas flag.
            var (vendas, vendasProdutos) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);

            // Groups sales rather than items by product. A sale appears once per matching item, so
            // a sale with two lines of product 3 is listed twice under product 3.
            return options.GetTabela<VirtualDatabase.DataModel.Produto>(_virtualDatabase)
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .GroupBy(a => a.produto, a => a.venda)
                .Select(g => new { Produto = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            // Passes false, reading Produtos, VendasProduto and Vendas with no date filter.
            return GetVendasPorEntidade(false);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            var produtoVendasProdutos = produtos.Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            // The item is carried only to link product to sale; the element selector keeps just
            // the sale.
            return produtoVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .GroupBy(a => a.produto, a => a.venda)
                .Select(g => new { Produto = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false, so the *ForaPeriodo collections are used for products, items and
            // sales.
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Works like the undated version but keeps only sales whose Emissao lies in the inclusive
        /// range.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var produtoVendasProdutos = produtos.Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // Example: product 5 sold in sale 10 on day 3 and sale 11 on day 8, with a range of
            // days 1 to 5, maps to [sale 10] only.
            return produtoVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.produto, a => a.venda)
                .Select(g => new { Produto = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosProdutos
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .GroupBy(a => a.produto, a => a.venda)
                .Select(g => new { Produto = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.Vendas);
        }

        // Cliente

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            // Passes false, reading Produtos, VendasProduto, Vendas and Clientes.
            return GetClientesPorEntidade(false);
        }
        /// <summary>
        /// Groups clients by product through the item, sale and client joins. A client appears once
        /// per matching sale item, so one who bought the product in three sales is listed three
        /// times. Sales whose ClienteID matches no client in the chosen set are dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            var produtoVendasProdutos = produtos.Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            // Attaches each item's sale so that the sale's ClienteID is available for the client
            // join below.
            var produtoVendasProdutoVendas = produtoVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda });
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            // The client join wraps the earlier row as a, so the product is reached as a.a.produto
            // and the sale as a.a.venda.
            return produtoVendasProdutoVendas
                .Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .GroupBy(a => a.a.produto, a => a.cliente)
                .Select(g => new { Produto = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.Clientes);
        }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false, so every table comes from the *ForaPeriodo collections, clients
            // included.
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Applies the Emissao filter after the client join, inclusive at both ends; without
        /// todasAsVendas, clients missing from ClientesForaPeriodo drop their rows.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var produtoVendasProdutos = produtos.Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var produtoVendasProdutoVendas = produtoVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda });
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            return produtoVendasProdutoVendas
                .Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.a.produto, a => a.cliente)
                .Select(g => new { Produto = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.Clientes);
        }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Reads ProdutosForaPeriodo and ClientesForaPeriodo with no flag to switch them, and
            // uses the caller's items and sales between them.
            return _virtualDatabase.ProdutosForaPeriodo
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .GroupBy(a => a.a.produto, a => a.cliente)
                .Select(g => new { Produto = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Produto, x => x.Clientes);
        }

        // ElementoFiltro

        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            // Passes false, so the products come from Produtos and the other element is asked for
            // its pairs with false.
            return GetTotalPorEntidade(elemento, false);
        }
        /// <summary>
        /// For each entity of another element, counts how many distinct products appear among that
        /// element's (entidade, vendaProduto) pairs. The pairs are joined to this side's products
        /// on ProdutoID and grouped by the other entity. Example: pairs (X, item for product 7),
        /// (X, item for product 7) and (X, item for product 9) give X the value 2.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            // Entities whose pairs match no product in the chosen set get no entry; each count is
            // boxed as object to fit the dictionary's value type.
            return produtos
                .Join
                (
                    elemento.GetQueryVendasProdutos(todasAsVendas),
                    produto => produto.ID,
                    entidade => entidade.vendaProduto.ProdutoID,
                    (produto, entidade) => new { produto, entidade }
                )
                .GroupBy(a => a.entidade.entidade, a => a.produto)
                .Select(g => new
                {
                    Entidade = g.Key,
                    Produtos = g.Select(x => x.ID).Distinct().Count()
                })
                .ToDictionary(x => (Entidade)x.Entidade, x => (object)x.Produtos);
        }
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false to both this method's product choice and the other element's query.
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // ToList runs the other element's query once, before the join, rather than deferring
            // it into this chain.
            var query = elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas).ToList();
            // Without todasAsVendas, pairs whose product is not in ProdutosForaPeriodo are not
            // counted.
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            return produtos
                .Join(query, produto => produto.ID, entidade => entidade.vendaProduto.ProdutoID, (produto, entidade) => new { produto, entidade })
                .GroupBy(a => a.entidade.entidade, a => a.produto)
                .Select(g => new
                {
                    Entidade = g.Key,
                    Produtos = g.Select(x => x.ID).Distinct().Count()
                })
                .ToDictionary(x => (Entidade)x.Entidade, x => (object)x.Produtos);
        }
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Passes the caller's sales and items through to the other element, then counts
            // distinct products against ProdutosForaPeriodo.
            return _virtualDatabase.ProdutosForaPeriodo
                .Join(elemento.GetQueryVendasProdutos(vendas, vendasProdutos), produto => produto.ID, entidade => entidade.vendaProduto.ProdutoID, (produto, entidade) => new { produto, entidade })
                .GroupBy(a => a.entidade.entidade, a => a.produto)
                .Select(g => new
                {
                    Entidade = g.Key,
                    Produtos = g.Select(x => x.ID).Distinct().Count()
                })
                .ToDictionary(x => (Entidade)x.Entidade, x => (object)x.Produtos);
        }
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            // Passes false, reading Produtos and VendasProduto.
            return GetQueryVendasProdutos(false);
        }
        /// <summary>
        /// Yields one (product, item) pair per sale item whose ProdutoID is in the chosen product
        /// set. The result is deferred, so each enumeration reruns the join against the collections
        /// as they are at that moment.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            // The product is upcast to Entidade so the pairs match the tuple type that
            // GetTotalPorEntidade groups on.
            return produtos
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto })
                .Select(a => ((Entidade)a.produto, a.vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Joins sales only to filter by Emissao; the sale is dropped from the output pair.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var produtoVendaProduto = produtos
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // Example: an item of product 2 in a sale on day 4 is yielded for a range of days 1 to
            // 4, but not for days 5 to 9.
            return produtoVendaProduto.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => ((Entidade)a.produto, a.vendaProduto));
        }
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Keeps an item only if its VendaID is in vendas and its ProdutoID is in
            // ProdutosForaPeriodo.
            return _virtualDatabase.ProdutosForaPeriodo
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .Select(a => ((Entidade)a.produto, a.vendaProduto));
        }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            // Passes false, reading Produtos, VendasProduto, Vendas and Clientes.
            return GetQueryClientes(false);
        }
        /// <summary>
        /// Yields (product, client) pairs. Grouping on an anonymous key of product and client
        /// collapses repeats, because anonymous types compare by their member values.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            var produtoVendasProdutos = produtos.Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var produtoVendasProdutoVendas = produtoVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda });
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            // Example: client C buying product P in sales 1 and 2 yields (P, C) once.
            return produtoVendasProdutoVendas
                .Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .GroupBy(a => new { produto = a.a.produto, cliente = a.cliente }, a => a.a.venda)
                .Select(g => ((Entidade)g.Key.produto, g.Key.cliente));
        }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// This dated version has no grouping step, so (P, C) appears once per matching sale item
        /// in range, for example twice for two sales.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var produtoVendasProdutos = produtos.Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var produtoVendasProdutoVendas = produtoVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda });
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            return produtoVendasProdutoVendas
                .Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .Select(a => ((Entidade)a.a.produto, a.cliente));
        }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Uses the same joins over the caller's sales and items, against ProdutosForaPeriodo
            // and ClientesForaPeriodo, with no grouping, so repeated pairs are kept.
            return _virtualDatabase.ProdutosForaPeriodo
                .Join(vendasProdutos, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => new { produto, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.produto, a.vendaProduto, venda })
                .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .Select(a => ((Entidade)a.a.produto, a.cliente));
        }

        // Agrupamento

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // Buckets each sale item by getPeriodo applied to its sale's Emissao, then counts
            // distinct ProdutoID values per bucket. Periodo's equality decides which dates share a
            // bucket and is also the key equality of the dictionary. Example: with a monthly
            // getPeriodo, January items for products 1, 1 and 3 give January the value 2. Periods
            // with no items have no entry.
            return _virtualDatabase.Vendas
                .Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto.ProdutoID)
                .Select(g => new
                {
                    Periodo = g.Key,
                    Produtos = g.Select(x => x).Distinct().Count()
                })
                .ToDictionary(x => x.Periodo, x => (object)x.Produtos);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Filters to the inclusive Emissao range before grouping, so getPeriodo is invoked
            // only for rows that pass.
            return _virtualDatabase.VendasForaPeriodo
                .Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto.ProdutoID)
                .Select(g => new
                {
                    Periodo = g.Key,
                    Produtos = g.Select(x => x).Distinct().Count()
                })
                .ToDictionary(x => x.Periodo, x => (object)x.Produtos);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Buckets the caller's lists the same way, with no date filter; an item whose VendaID
            // is not in vendas is dropped.
            return vendas
                .Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto.ProdutoID)
                .Select(g => new
                {
                    Periodo = g.Key,
                    Produtos = g.Select(x => x).Distinct().Count()
                })
                .ToDictionary(x => x.Periodo, x => (object)x.Produtos);
        }

        // Ajuda

        public string GetAjudaTotal(double total) => $"Foram vendidos {FormatoTotal(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} diferentes no período.";

        /// <summary>
        /// The singular name is used only when the average is exactly 1. An average of 0.999
        /// renders as "1.00" under N2 but still takes the plural.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"São vendidos, em média, {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} diferentes por {nomePeriodo}.";

        public string GetAjudaMediaPorCliente(double total)
        {
            // 1f is promoted to double for the comparison, and 1 is exact in both types, so this
            // behaves like comparing with 1.
            var nome = total == 1f ? NomeSingular : NomePlural;
            // The database description is lowercased with the current culture so it can sit
            // mid-sentence.
            return $"Cada cliente compra, em média, {FormatoMedia(total)} {nome.ToLower()}.";
        }
    }
}
