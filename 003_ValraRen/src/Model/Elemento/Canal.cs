using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;
using static System.String;
using CanalBanco = ValraRen.VirtualDatabase.DataModel.Canal;

namespace ValraRen.Model.Elemento
{
    public class Canal : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Set once in the constructor and never replaced; every property and query reads its
        /// collections from here at the moment it is called.
        /// </summary>
        private readonly Database _virtualDatabase;

        /// <summary>
        /// Nome da entidade no singular.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

        /// <summary>
        /// Nome da entidade no plural.
        /// </summary>
        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// Ícone da entidade.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeCanais");

        /// <summary>
        /// Cor do ícone da entidade.
        /// </summary>
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeCanais");

        /// <summary>
        /// Indica se a entidade permite comparação com o histórico.
        /// </summary>
        public bool PermiteHistorico => true;

        /// <summary>
        /// Indica se a entidade permite filtro de dados.
        /// </summary>
        public bool PermiteFiltroDados => true;

        /// <summary>
        /// "Número" que representa a entidade no Cyreren.
        /// </summary>
        public eTipo? TipoBanco => eTipo.Canal;

        /// <summary>
        /// Tipo de seleção da popup que seleciona os itens da entidade.
        /// </summary>
        public eTipoSelecao TipoElemento => eTipoSelecao.Canal;

        /// <summary>
        /// Formato de como os totais da entidade devem ser exibidos, como quantidade de vendas ou valor total.
        /// </summary>
        public Func<double, string> FormatoTotal => valor => $"{valor:N0}";

        /// <summary>
        /// Formato de como as médias da entidade devem ser exibidas, como valor médio por cliente ou valor médio por item.
        /// </summary>
        public Func<double, string> FormatoMedia => valor => $"{valor:N2}";

        /// <summary>
        /// Tipo da descrição da entidade; "número" é chamado de código enquanto "texto" é chamado de descrição. Ex.: Cliente X#CódigoCliente ou PlanoPagamento X#Descrição
        /// </summary>
        public Type Type => typeof(int);

        /// <summary>
        /// Indica que a entidade começa pelo menor valor. Usado para entidades como data, partindo do histórico.
        /// </summary>
        public bool RankingInvertido => false;

        /// <summary>
        /// Indica como o total da entidade deve ser exibido no título de uma coluna do gráfico de Colunas.
        /// Se for um item monetário como venda ou custo, deve exibir o total na frente do total por período, como "151/R$182,541.39".
        /// </summary>
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;

        /// <summary>
        /// Indica em que momento o item pode ser selecionado no perfil de acesso - por pedido ou por produto do pedido.
        /// </summary>
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDePedido;

        /// <summary>
        /// First throws InvalidOperationException when Tipos has no entry whose TipoColuna is
        /// Canal; the flag is re-read on every access, so it reflects the current state of that
        /// entry.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Canal).Ativo;

        public string Descricao => "Informação atrelada ao pedido";

        /// <summary>
        /// Reuses NomePlural, so the abbreviation also comes from the database description.
        /// </summary>
        public string Sigla => NomePlural;

        /// <summary>
        /// The database is stored as given and is not checked for null; a null value only fails
        /// later, on the first property or query that reads it.
        /// </summary>
        public Canal(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.Canais;
        }

        /// <summary>
        /// Calcula o total da entidade, como a quantidade de vendas ou o valor total de vendas.
        /// Esse método pode ser utilizado para consultas que não necessitam de período de datas.
        /// </summary>
        public double GetTotal()
        {
            // Counts rows of the Canais collection, not sales, so a channel with no sales still
            // counts here; the int result widens to double.
            return _virtualDatabase.Canais.Count();
        }

        /// <summary>
        /// Calcula o total da entidade, como a quantidade de vendas ou o valor total de vendas, dentro do período de datas especificado.
        /// Esse método pode ser utilizado para consultas que necessitam de período de datas.
        /// </summary>
        /// <param name="dataInicial">Data inicial que limita o intervalo usado para filtrar vendas.</param>
        /// <param name="dataFinal">Data final que limita o intervalo usado para filtrar vendas.</param>
        /// <returns>O total calculado como int ou double</returns>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Counts distinct channel IDs among the sales in range, not channel rows, and both ends of
        /// the range are inclusive. For example, sales in range with CanalID 2, 2 and 5 give 2, and
        /// an empty range gives 0. When the flag is false the sales come from VendasForaPeriodo.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo)
                .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                .Select(x => x.CanalID)
                .Distinct()
                .Count();
        }

        /// <summary>
        /// Counts distinct CanalID values across the given sales; an empty list gives 0.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas
                 .Select(x => x.CanalID)
                 .Distinct()
                 .Count();
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.Canais;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            // Join is an inner join: a channel with no sales is dropped, and so is a sale whose
            // CanalID matches no channel.
            var vendasJoin = canais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            IEnumerable<VendaProduto> vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            // This second join fans out, so a sale with three products produces three rows, each
            // carrying the same channel.
            var canaisJoin = vendasJoin
                .Join(vendasProduto,
                a => a.venda.ID, // Chave estrangeira da Venda
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto });

            // Groups on the channel instance and keeps only the product rows; a channel appears as
            // a key only if at least one of its sales has a product row. The key is cast to
            // Entidade to fit the dictionary type.
            var vendasProdutosPorEntidade = canaisJoin
                .GroupBy(a => a.a.canal, a => a.vendaProduto)
                .Select(g => new { Canal = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.VendasProdutos);

            return vendasProdutosPorEntidade;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// When the flag is false, channels, sales and products all come from the ForaPeriodo
        /// collections; the date range is applied only after the joins.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.CanaisForaPeriodo;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var vendasJoin = canais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            IEnumerable<VendaProduto> vendasProdutosForaPeriodo = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            // The filter keeps rows whose sale Emissao lies inside the range, both ends inclusive,
            // so a sale emitted on dataFinal itself is kept; channels whose sales all fall outside
            // the range are left out of the result.
            var canaisJoin = vendasJoin
                .Join(vendasProdutosForaPeriodo,
                a => a.venda.ID, // Chave estrangeira da Venda
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);

            var vendasProdutosPorEntidade = canaisJoin
                .GroupBy(a => a.a.canal, a => a.vendaProduto)
                .Select(g => new { Canal = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.VendasProdutos);

            return vendasProdutosPorEntidade;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var vendasJoin = _virtualDatabase.TodosCanais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            var canaisJoin = vendasJoin
                .Join(vendasProdutos,
                a => a.venda.ID, // Chave estrangeira da Venda
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto });

            // Grouping and the cast to Entidade follow the same rules as the other product
            // overloads.
            var vendasProdutosPorEntidade = canaisJoin
                .GroupBy(a => a.a.canal, a => a.vendaProduto)
                .Select(g => new { Canal = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.VendasProdutos);

            return vendasProdutosPorEntidade;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        /// <summary>
        /// Same join and grouping as the product form, one level shallower: each channel maps to
        /// its sales, and each sale appears once because it has a single CanalID. For example,
        /// channel 1 with sales A and B gives {1: [A, B]}.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.Canais;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var vendasPorEntidade = canais
                .Join(vendas,
                canal => canal.ID,
                venda => venda.CanalID,
                (canal, venda) => new { canal, venda })
                .GroupBy(a => a.canal, a => a.venda)
                .Select(g => new { Canal = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.Vendas);

            return vendasPorEntidade;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// When the flag is false the ForaPeriodo channel and sale collections are used; the range
        /// is applied to Emissao right after the join.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.CanaisForaPeriodo;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // The filter runs before grouping, so a channel with no sales in range gets no key at
            // all rather than an empty list.
            var vendasPorEntidade = canais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda })
                 .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                 .GroupBy(a => a.canal, a => a.venda)
                 .Select(g => new { Canal = g.Key, Vendas = g.Select(x => x) })
                 .ToDictionary(x => (Entidade)x.Canal, x => x.Vendas);

            return vendasPorEntidade;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var vendasPorEntidade = _virtualDatabase.TodosCanais
                .Join(vendas,
                canal => canal.ID,
                venda => venda.CanalID,
                (canal, venda) => new { canal, venda })
                .GroupBy(a => a.canal, a => a.venda)
                .Select(g => new { Canal = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.Vendas);

            return vendasPorEntidade;
        }

        /// <summary>
        /// The options object picks both the sales table and the channel table from the database;
        /// the join and grouping then match the other sale overloads.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            IEnumerable<Venda> vendas = options.GetTabelaVendas(_virtualDatabase);

            var vendasPorEntidade = options.GetTabela<CanalBanco>(_virtualDatabase)
                .Join(vendas,
                canal => canal.ID,
                venda => venda.CanalID,
                (canal, venda) => new { canal, venda })
                .GroupBy(a => a.canal, a => a.venda)
                .Select(g => new { Canal = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.Vendas);

            return vendasPorEntidade;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Clients are reached through the sale's ClienteID and are not made distinct, so a client
        /// who bought three times through one channel appears three times in that channel's list.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.Canais;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var vendasJoin = canais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            // This collection is picked by the same flag as channels and sales, so the three
            // sources stay consistent.
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            var clientesJoin = vendasJoin
                .Join(clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID, // Chave estrangeira da Venda
                (a, cliente) => new { a, cliente });

            var clientesPorEntidade = clientesJoin
                .GroupBy(a => a.a.canal, a => a.cliente)
                .Select(g => new { Canal = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.Clientes);

            return clientesPorEntidade;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Date form of the client grouping: with the flag false it uses the ForaPeriodo channels,
        /// sales and clients, then filters on the sale's Emissao with both ends inclusive.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.CanaisForaPeriodo;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var vendasJoin = canais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            IEnumerable<VirtualDatabase.DataModel.Cliente> clientesForaPeriodo = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            var clientesJoin = vendasJoin
                .Join(clientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID, // Chave estrangeira da Venda
                (a, cliente) => new { a, cliente })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);

            // Repeated clients are kept here as well, one entry per sale in range.
            var clientesPorEntidade = clientesJoin
                .GroupBy(a => a.a.canal, a => a.cliente)
                .Select(g => new { Canal = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.Clientes);

            return clientesPorEntidade;
        }

        /// <summary>
        /// Joins the caller's sales against the ForaPeriodo channel and client collections; a sale
        /// whose channel or client is missing from those collections is dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var vendasJoin = _virtualDatabase.CanaisForaPeriodo
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            var clientesJoin = vendasJoin
                .Join(_virtualDatabase.ClientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID, // Chave estrangeira da Venda
                (a, cliente) => new { a, cliente });

            var clientesPorEntidade = clientesJoin
                .GroupBy(a => a.a.canal, a => a.cliente)
                .Select(g => new { Canal = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Canal, x => x.Clientes);

            return clientesPorEntidade;
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// Asks the other element for its sales grouped by its own entities, then counts the
        /// distinct channels among each entity's sales. For example, if entity X has sales with
        /// CanalID 1, 1 and 3, X maps to 2. Only entities that the other element returns get a key,
        /// and each count is boxed as an int.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            var items = elemento.GetVendasPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    x.Key,
                    Canais = x.Value
                   .Select(venda => venda.CanalID)
                   .Distinct()
                   .Count()
                });
            return items.ToDictionary(x => x.Key, x => (object)x.Canais);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same counting over the other element's sales in the given range; which collections are
        /// used depends on how that element implements its date form.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var items = elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    x.Key,
                    Canais = x.Value
                   .Select(venda => venda.CanalID)
                   .Distinct()
                   .Count()
                });
            return items.ToDictionary(x => x.Key, x => (object)x.Canais);
        }

        /// <summary>
        /// Same counting over the caller's sales, grouped by the other element.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var items = elemento.GetVendasPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    x.Key,
                    Canais = x.Value
                   .Select(venda => venda.CanalID)
                   .Distinct()
                   .Count()
                });
            return items.ToDictionary(x => x.Key, x => (object)x.Canais);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Flat form of the product join: yields one (channel, product) pair per sale product. The
        /// query runs only when it is enumerated, and it runs again on each enumeration.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.Canais;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var vendasJoin = canais
                .Join(vendas,
                canal => canal.ID,
                venda => venda.CanalID,
                (canal, venda) => new { canal, venda });

            // Picked by the same flag as the channels and sales above.
            IEnumerable<VendaProduto> vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

            var vendasProdutosQuery = vendasJoin
                .Join(vendasProduto,
                a => a.venda.ID, // Chave estrangeira da Venda
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => ((Entidade)a.canal, vendaProduto));

            return vendasProdutosQuery;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// With the flag false, the ForaPeriodo collections feed the joins; the range is then
        /// applied to the sale's Emissao, both ends inclusive.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.CanaisForaPeriodo;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var vendasJoin = canais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            IEnumerable<VendaProduto> vendasProdutosForaPeriodo = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            // The anonymous pair is kept until after the filter because the filter needs the sale,
            // which the final tuple no longer carries.
            var vendasProdutosQuery = vendasJoin
                .Join(vendasProdutosForaPeriodo,
                a => a.venda.ID, // Chave estrangeira da Venda
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .Select(a => ((Entidade)a.a.canal, a.vendaProduto));

            return vendasProdutosQuery;
        }

        /// <summary>
        /// Joins the caller's sales against CanaisForaPeriodo, and the caller's products against
        /// those sales.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var vendasJoin = _virtualDatabase.CanaisForaPeriodo
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            var vendasProdutosQuery = vendasJoin
                .Join(vendasProdutos,
                a => a.venda.ID, // Chave estrangeira da Venda
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => ((Entidade)a.canal, vendaProduto));

            return vendasProdutosQuery;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        /// <summary>
        /// Yields each channel–client pair once.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.Canais;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

            var vendasJoin = canais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            var clientesJoin = vendasJoin
                .Join(clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID, // Chave estrangeira da Venda
                (a, cliente) => new { a, cliente });

            // Grouping on an anonymous type compares its members, so each channel–client
            // combination becomes one group; a client who bought twice through channel 1 yields a
            // single pair.
            var clientesQuery = clientesJoin
                .GroupBy(a => new { a.a.canal, cliente = a.cliente }, a => a.a.venda)
                .Select(a => ((Entidade)a.Key.canal, a.Key.cliente));

            return clientesQuery;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Unlike the bool form, this query does not group, so a pair is yielded once for every
        /// matching sale in range, and repeats stay in the sequence.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<CanalBanco> canais = todasAsVendas ? _virtualDatabase.TodosCanais : _virtualDatabase.CanaisForaPeriodo;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var vendasJoin = canais
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            IEnumerable<VirtualDatabase.DataModel.Cliente> clientesForaPeriodo = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            // The range test runs after the client join, on the sale's Emissao, both ends
            // inclusive.
            var clientesJoin = vendasJoin
                .Join(clientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID, // Chave estrangeira da Venda
                (a, cliente) => new { a, cliente })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);

            var clientesQuery = clientesJoin
                .Select(a => ((Entidade)a.a.canal, a.cliente));

            return clientesQuery;
        }

        /// <summary>
        /// Uses the ForaPeriodo channels and clients with the caller's sales, and yields one pair
        /// per matching sale, without grouping.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var vendasJoin = _virtualDatabase.CanaisForaPeriodo
                 .Join(vendas,
                 canal => canal.ID,
                 venda => venda.CanalID,
                 (canal, venda) => new { canal, venda });

            var clientesJoin = vendasJoin
                .Join(_virtualDatabase.ClientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID, // Chave estrangeira da Venda
                (a, cliente) => new { a, cliente });

            var clientesQuery = clientesJoin
                .Select(a => ((Entidade)a.a.canal, a.cliente));

            return clientesQuery;
        }

        /// <summary>
        /// getPeriodo maps each sale's Emissao to a period key, and each period counts its distinct
        /// channel IDs. For example, if a month's sales have CanalID 1, 2 and 2, that month maps to
        /// 2. Periods with no sales are absent, and keys are merged using Periodo's own equality.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            var items = _virtualDatabase.Vendas
               .GroupBy(
                   venda => getPeriodo(venda.Emissao),
                   venda => venda.CanalID
               )
               .Select(g => new
               {
                   Periodo = g.Key,
                   Canais = g.Distinct().Count()
               });

            return items.ToDictionary(x => x.Periodo, x => (object)x.Canais);
        }

        /// <summary>
        /// The range is applied before grouping, so only periods that hold at least one sale in
        /// range appear.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            var items = _virtualDatabase.VendasForaPeriodo
               .Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
               .GroupBy(
                   venda => getPeriodo(venda.Emissao),
                   venda => venda.CanalID
               )
               .Select(g => new
               {
                   Periodo = g.Key,
                   Canais = g.Distinct().Count()
               });

            return items.ToDictionary(x => x.Periodo, x => (object)x.Canais);
        }

        /// <summary>
        /// Groups the caller's sales in the same way; an empty list gives an empty dictionary.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var items = vendas
               .GroupBy(
                   venda => getPeriodo(venda.Emissao),
                   venda => venda.CanalID
               )
               .Select(g => new
               {
                   Periodo = g.Key,
                   Canais = g.Distinct().Count()
               });

            return items.ToDictionary(x => x.Periodo, x => (object)x.Canais);
        }

        public string GetAjudaTotal(double total)
        {
            // Any total other than exactly 1 takes the plural name, so 0 and 2.5 use the plural
            // and 1 uses the singular.
            var nome = total != 1 ? NomePlural : NomeSingular;

            // The total goes through FormatoTotal, so 2.6 prints as "3", while the unrounded 2.6
            // still picks the plural name.
            return $"Há {FormatoTotal(total)} {nome.ToLower()} com vendas no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // The same singular or plural rule applies to the average.
            var nome = total != 1 ? NomePlural : NomeSingular;

            // The average is printed with two decimals, and nomePeriodo is inserted exactly as
            // given.
            return $"Há vendas de {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            // The name is lowercased here and again in the concatenation below; for total 1 the
            // singular name is used.
            var nome = (total != 1 ? NomePlural : NomeSingular).ToLower();

            return "Cada cliente compra, em média, de " + FormatoMedia(total) + " " + nome.ToLower();
        }
    }
}
