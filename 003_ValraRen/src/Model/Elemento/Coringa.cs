using ValraRen.Helpers;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection.Metadata;
using System.Text.Json;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Serves as both the descriptor (names, icon, colour, formats) and the data source for
    /// filtering and ranking; all descriptor values are fixed here except the names and
    /// PossuiAcesso, which are read from the database on each access.
    /// </summary>
    public class Coringa : IElemento, IElementoFiltro
    {
        /// <summary>
        /// TipoBanco always returns eTipo.Coringa, so the empty-string branch is not reached from
        /// this class and the name always comes from the database's type description.
        /// </summary>
        public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";
        /// <summary>
        /// FindResource throws when the key is not in the application's resources, and the lookup
        /// is repeated on every property read rather than cached.
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeCoringas");
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeCoringas");
        public bool PermiteHistorico => true;
        public bool PermiteFiltroDados => true;
        public eTipo? TipoBanco => eTipo.Coringa;
        public eTipoSelecao TipoElemento => eTipoSelecao.Coringa;
        /// <summary>
        /// Totals are counts, so N0 shows no decimals with the current culture's separators, e.g.
        /// 1234.4 becomes "1,234" under an English culture.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);
        /// <summary>
        /// Averages keep two decimals, e.g. 1.5 becomes "1.50" under an English culture.
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);
        /// <summary>
        /// Values produced for this element are whole counts of distinct coringas, matching the int
        /// boxed into the object dictionaries below.
        /// </summary>
        public Type Type => typeof(int);
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDePedido;
        /// <summary>
        /// First throws InvalidOperationException if the database holds no type entry whose
        /// TipoColuna is Coringa; the Ativo flag is read anew on each access.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Coringa).Ativo;
        public bool RankingInvertido => false;

        public string Descricao => "Informação atrelada ao pedido";
        /// <summary>
        /// The short label is the same text as the plural name, so it is empty whenever NomePlural
        /// is.
        /// </summary>
        public string Sigla => NomePlural;

        /// <summary>
        /// The single source for every query; the lazy sequences returned by the GetQuery* methods
        /// read it again each time they are enumerated.
        /// </summary>
        private readonly Database _virtualDatabase;

        public Coringa(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return !todasAsVendas ? _virtualDatabase.Coringas : _virtualDatabase.TodosCoringas;
        }

        /// <summary>
        /// Counts every record in Coringas whether or not it has sales, unlike the other overloads,
        /// which count distinct CoringaID values found in sales.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.Coringas.Count();
        }

        /// <summary>
        /// Same as the three-argument overload with todasAsVendas false, so it reads
        /// VendasForaPeriodo.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Both range ends are inclusive and only distinct CoringaID values are counted: sales in
        /// range with coringa IDs 5, 5 and 7 give 2. If dataInicial is after dataFinal, no sale
        /// passes and the result is 0.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return (!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas).Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                .Select(x => x.CoringaID).Distinct().Count();
        }

        /// <summary>
        /// Counts distinct CoringaID over exactly the supplied sales, with no date filter; an empty
        /// list gives 0 and a null list makes Select throw ArgumentNullException.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.Select(x => x.CoringaID).Distinct().Count();
        }

        /// <summary>
        /// Same as the todasAsVendas overload with false.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Chains two inner joins, coringa to sale on CoringaID and sale to sale product on
        /// VendaID, then groups the products under their coringa. A coringa with no sales, or whose
        /// sales have no products, is left out of the dictionary rather than mapped to an empty
        /// sequence. GroupBy already merges equal coringas, so the ToDictionary keys cannot
        /// collide.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.Coringas : _virtualDatabase.TodosCoringas).Join(
                       !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas,
                            coringa => coringa.ID,
                            venda => venda.CoringaID,
                            (coringa, venda) => new { coringa = coringa, venda = venda });

            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            // Each grouped sequence holds one entry per joined sale product, so a coringa with two
            // sales of three products each maps to six VendaProduto items.
            return queryCoringaVenda.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto })
                    .GroupBy(a_vendaProduto => a_vendaProduto.a.coringa, a_vendaProduto => a_vendaProduto.vendaProduto)
                    .Select(g => new
                    {
                        Coringa = g.Key,
                        VendasProdutos = g.Select(x => x)
                    })
                    .ToDictionary(x => (Entidade)x.Coringa, x => x.VendasProdutos);
        }

        /// <summary>
        /// Same as the four-argument overload with todasAsVendas false, so it reads the
        /// *ForaPeriodo collections.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The date filter runs after both joins and tests the sale's Emissao, not the product's. A
        /// sale emitted exactly on dataFinal is kept, and one emitted the next day drops all of its
        /// products.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.CoringasForaPeriodo : _virtualDatabase.TodosCoringas).Join(
                       !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas,
                            coringa => coringa.ID,
                            venda => venda.CoringaID,
                            (coringa, venda) => new { coringa = coringa, venda = venda });

            // With todasAsVendas false the products also come from VendasProdutoForaPeriodo, so a
            // product must be in that collection as well as belong to a sale in range.
            var vendasProdutos = (!todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto);

            return queryCoringaVenda.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto })
                    .Where(a_vendaProduto => a_vendaProduto.a.venda.Emissao >= dataInicial && a_vendaProduto.a.venda.Emissao <= dataFinal)
                    .GroupBy(a_vendaProduto => a_vendaProduto.a.coringa, a_vendaProduto => a_vendaProduto.vendaProduto)
                    .Select(g => new
                    {
                        Coringa = g.Key,
                        VendasProdutos = g.Select(x => x)
                    })
                    .ToDictionary(x => (Entidade)x.Coringa, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {

            var queryCoringaVendaProduto = _virtualDatabase.TodosCoringas.Join(vendas,
                            coringa => coringa.ID,
                            venda => venda.CoringaID,
                            (coringa, venda) => new { coringa = coringa, venda = venda })
                            .Join(vendasProdutos,
                                    a => a.venda.ID,
                                    vendaProduto => vendaProduto.VendaID,
                                    (a, vendaProduto) => new { a, vendaProduto });

            var vendasProdutosPorCoringa =
                    from a in queryCoringaVendaProduto
                    group a.vendaProduto by a.a.coringa into g
                    select new { Coringa = (Entidade)g.Key, VendasProdutos = g.Select(x => x) };



            return vendasProdutosPorCoringa.ToDictionary(x => x.Coringa, x => x.VendasProdutos);
        }

        /// <summary>
        /// Both tables are obtained from options against this database, and the rows it returns for
        /// each are what get joined; coringas with no matching sale are absent from the result.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            var queryCoringaVendaFiltrados = options.GetTabela<ValraRen.VirtualDatabase.DataModel.Coringa>(_virtualDatabase).Join(
                           options.GetTabelaVendas(_virtualDatabase),
                                coringa => coringa.ID,
                                venda => venda.CoringaID,
                                (coringa, venda) => new { coringa = coringa, venda = venda });

            return queryCoringaVendaFiltrados
                    .GroupBy(a => a.coringa, a => a.venda)
                    .Select(g => new { Coringa = (Entidade)g.Key, Vendas = g.Select(x => x) }).ToDictionary(x => x.Coringa, x => x.Vendas);

        }

        /// <summary>
        /// Same as the todasAsVendas overload with false.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        /// <summary>
        /// Groups sales directly under their coringa after one join, so each list holds every sale
        /// carrying that CoringaID, and coringas without sales are left out.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.Coringas : _virtualDatabase.TodosCoringas).Join(
                         !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas,
                                   coringa => coringa.ID,
                                   venda => venda.CoringaID,
                                   (coringa, venda) => new { coringa = coringa, venda = venda });

            return queryCoringaVenda
                    .GroupBy(a => a.coringa, a => a.venda)
                    .Select(g => new { Coringa = (Entidade)g.Key, Vendas = g.Select(x => x) }).ToDictionary(x => x.Coringa, x => x.Vendas);
        }

        /// <summary>
        /// Same as the four-argument overload with todasAsVendas false.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Filters the joined pairs on the sale's Emissao with both ends inclusive before grouping,
        /// so a coringa whose only sales fall outside the range disappears from the keys.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.CoringasForaPeriodo : _virtualDatabase.TodosCoringas).Join(
                        !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas,
                            coringa => coringa.ID,
                            venda => venda.CoringaID,
                            (coringa, venda) => new { coringa = coringa, venda = venda });

            return queryCoringaVenda.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                    .GroupBy(a => a.coringa, a => a.venda)
                    .Select(g => new { Coringa = (Entidade)g.Key, Vendas = g.Select(x => x) }).ToDictionary(x => x.Coringa, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var queryCoringaVendaProduto = _virtualDatabase.TodosCoringas.Join(vendas,
                            coringa => coringa.ID,
                            venda => venda.CoringaID,
                            (coringa, venda) => new { coringa = coringa, venda = venda });

            return queryCoringaVendaProduto
                    .GroupBy(a => a.coringa, a => a.venda)
                    .Select(g => new { Coringa = (Entidade)g.Key, Vendas = g.Select(x => x) }).ToDictionary(x => x.Coringa, x => x.Vendas);

        }

        /// <summary>
        /// Same as the todasAsVendas overload with false.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Joins sale to client on ClienteID after the coringa join. The grouped list is not made
        /// distinct, so a client with two sales under one coringa appears twice in that coringa's
        /// list.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.Coringas : _virtualDatabase.TodosCoringas).Join(
                        !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas,
                            coringa => coringa.ID,
                            venda => venda.CoringaID,
                            (coringa, venda) => new { coringa = coringa, venda = venda });

            // The client source follows the same flag, so with false a sale whose client is not in
            // Clientes is dropped by the inner join.
            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;

            return queryCoringaVenda.Join(
                    clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente })
                    .GroupBy(a => a.a.coringa, a => a.cliente)
                    .Select(g => new { Coringa = (Entidade)g.Key, Clientes = g.Select(x => x) }).ToDictionary(x => x.Coringa, x => x.Clientes);
        }

        /// <summary>
        /// Same as the four-argument overload with todasAsVendas false.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Same shape as the undated overload, with the *ForaPeriodo collections when the flag is
        /// false and an inclusive filter on the sale's Emissao applied after the client join.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.CoringasForaPeriodo : _virtualDatabase.TodosCoringas).Join(
                        !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas,
                            coringa => coringa.ID,
                            venda => venda.CoringaID,
                            (coringa, venda) => new { coringa = coringa, venda = venda });

            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;

            return queryCoringaVenda.Join(
                    clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente })
                    .Where(a_cliente => a_cliente.a.venda.Emissao >= dataInicial && a_cliente.a.venda.Emissao <= dataFinal)
                    .GroupBy(a => a.a.coringa, a => a.cliente)
                    .Select(g => new { Coringa = (Entidade)g.Key, Clientes = g.Select(x => x) }).ToDictionary(x => x.Coringa, x => x.Clientes);
        }

        /// <summary>
        /// Unlike the sales and sale-products list overloads, this one reads CoringasForaPeriodo
        /// and ClientesForaPeriodo. A supplied sale whose coringa or client is not in those
        /// collections contributes nothing.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.CoringasForaPeriodo.Join(
                        vendas,
                            coringa => coringa.ID,
                            venda => venda.CoringaID,
                            (coringa, venda) => new { coringa = coringa, venda = venda })
                            .Join(_virtualDatabase.ClientesForaPeriodo,
                                    a => a.venda.ClienteID,
                                    cliente => cliente.ID,
                                    (a, cliente) => new { a, cliente })
                            .GroupBy(a => a.a.coringa, a => a.cliente)
                            .Select(g => new { Coringa = (Entidade)g.Key, Clientes = g.Select(x => x) }).ToDictionary(x => x.Coringa, x => x.Clientes);
        }

        /// <summary>
        /// Same as the todasAsVendas overload with false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// Uses another element's grouping of sales by its own entities and counts distinct
        /// coringas within each group. If entity A's sales carry coringa IDs 3, 3 and 8, A maps to
        /// 2. The count is boxed as object to fit the shared dictionary type.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento.GetVendasPorEntidade(todasAsVendas)
                 .Select(x => new { Elemento = x.Key, Coringas = x.Value.Select(x => x.CoringaID).Distinct().Count() })
                 .ToDictionary(x => x.Elemento, x => (object)x.Coringas);
        }

        /// <summary>
        /// Same as the five-argument overload with todasAsVendas false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Range and flag are passed straight through, so the other element decides which
        /// collections and date filter apply before coringas are counted.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new { Elemento = x.Key, Coringas = x.Value.Select(x => x.CoringaID).Distinct().Count() })
                .ToDictionary(x => x.Elemento, x => (object)x.Coringas);
        }

        /// <summary>
        /// The supplied lists go to the other element unchanged, and the distinct CoringaID count
        /// is taken per entity it returns.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetVendasPorEntidade(vendas, vendasProdutos)
                .Select(x => new { Elemento = x.Key, Coringas = x.Value.Select(v => v.CoringaID).Distinct().Count() })
                .ToDictionary(x => x.Elemento, x => (object)x.Coringas);
        }

        /// <summary>
        /// Same as the todasAsVendas overload with false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Returns ungrouped (coringa, sale product) pairs as a deferred query, so the joins run
        /// again on each enumeration and reflect the database at that moment.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.Coringas : _virtualDatabase.TodosCoringas).Join(
                        !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas,
                             coringa => coringa.ID,
                             venda => venda.CoringaID,
                             (coringa, venda) => new { coringa = coringa, venda = venda });

            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            return queryCoringaVenda.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => ((Entidade)a.coringa, vendaProduto)
            );
        }

        /// <summary>
        /// Same as the four-argument overload with todasAsVendas false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The date filter runs on the sale's Emissao before the projection to tuples, because the
        /// tuple no longer carries the sale.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.CoringasForaPeriodo : _virtualDatabase.TodosCoringas).Join(
                        !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas,
                             coringa => coringa.ID,
                             venda => venda.CoringaID,
                             (coringa, venda) => new { coringa = coringa, venda = venda });

            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            return queryCoringaVenda.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }
            ).Where(a_vendaProduto => a_vendaProduto.a.venda.Emissao >= dataInicial && a_vendaProduto.a.venda.Emissao <= dataFinal)
             .Select(a_vendaProduto => ((Entidade)a_vendaProduto.a.coringa, a_vendaProduto.vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.CoringasForaPeriodo.Join(
                        vendas,
                         coringa => coringa.ID,
                         venda => venda.CoringaID,
                         (coringa, venda) => new { coringa, venda })
                         .Join(
                            vendasProdutos,
                            a => a.venda.ID,
                            vendaProduto => vendaProduto.VendaID,
                            (a, vendaProduto) => ((Entidade)a.coringa, vendaProduto));
        }

        /// <summary>
        /// Same as the todasAsVendas overload with false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        /// <summary>
        /// Grouping on the anonymous (coringa, cliente) pair collapses repeats, because anonymous
        /// types compare member by member. A client with three sales under one coringa yields a
        /// single pair, and the grouped sales themselves are discarded.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.Coringas : _virtualDatabase.TodosCoringas).Join(
                     !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas,
                             coringa => coringa.ID,
                             venda => venda.CoringaID,
                             (coringa, venda) => new { coringa = coringa, venda = venda });

            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;

            return queryCoringaVenda.Join(
                    clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente })
                    .GroupBy(a => new { a.a.coringa, a.cliente }, a => a.a.venda)
                    .Select(g => ((Entidade)g.Key.coringa, g.Key.cliente));
        }

        /// <summary>
        /// Same as the four-argument overload with todasAsVendas false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// This overload does not group, so a (coringa, client) pair is emitted once per matching
        /// sale in the range, unlike the undated overload.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var queryCoringaVenda = (!todasAsVendas ? _virtualDatabase.CoringasForaPeriodo : _virtualDatabase.TodosCoringas).Join(
                     !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas,
                             coringa => coringa.ID,
                             venda => venda.CoringaID,
                             (coringa, venda) => new { coringa = coringa, venda = venda });

            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;

            return queryCoringaVenda.Join(
                    clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente })
                    .Where(a_cliente => a_cliente.a.venda.Emissao >= dataInicial && a_cliente.a.venda.Emissao <= dataFinal)
                    .Select(a_cliente => ((Entidade)a_cliente.a.coringa, a_cliente.cliente));
        }

        /// <summary>
        /// No grouping and no date filter: one pair per supplied sale, kept only when both its
        /// coringa and its client exist in the *ForaPeriodo collections.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.CoringasForaPeriodo.Join(
                    vendas,
                        coringa => coringa.ID,
                        venda => venda.CoringaID,
                        (coringa, venda) => new { coringa = coringa, venda = venda })
                        .Join(_virtualDatabase.ClientesForaPeriodo,
                                a => a.venda.ClienteID,
                                cliente => cliente.ID,
                                (a, cliente) => new { a, cliente })
                        .Select(a_cliente => ((Entidade)a_cliente.a.coringa, a_cliente.cliente));
        }

        /// <summary>
        /// getPeriodo maps each sale's Emissao to a Periodo key, and GroupBy uses that key's
        /// equality, so dates meant to share a period must yield equal keys. Each period counts its
        /// distinct coringas: sales with coringa IDs 1, 2 and 2 give 2.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas
                    .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.CoringaID)
                    .Select(g => new { Periodo = g.Key, Coringa = g.Distinct().Count() })
                    .ToDictionary(x => x.Periodo, x => (object)x.Coringa);
        }

        /// <summary>
        /// Reads VendasForaPeriodo and keeps only sales emitted between the inclusive bounds before
        /// grouping, so periods with no sales in range produce no entry.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return _virtualDatabase.VendasForaPeriodo
                    .Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
                    .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.CoringaID)
                    .Select(g => new { Periodo = g.Key, Coringa = g.Distinct().Count() })
                    .ToDictionary(x => x.Periodo, x => (object)x.Coringa);
        }

        /// <summary>
        /// Groups exactly the supplied sales; sale products are not read, and an empty list gives
        /// an empty dictionary.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas
                    .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.CoringaID)
                    .Select(g => new { Periodo = g.Key, Coringa = g.Distinct().Count() })
                    .ToDictionary(x => x.Periodo, x => (object)x.Coringa);
        }

        /// <summary>
        /// Chooses the singular only when total is exactly 1, so 0 and 2 both use the plural; e.g.
        /// 1 gives "Há 1 …" followed by the lower-cased singular name.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            var descricaoTipo = ((total != 1) ? NomePlural : NomeSingular);
            return $"Há {FormatoTotal(total)} {descricaoTipo.ToLower()} com vendas no período.";
        }

        /// <summary>
        /// The choice tests the raw double, not the formatted text, so 1.004 prints as "1.00" yet
        /// takes the plural name.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            var descricaoTipo = ((total != 1) ? NomePlural : NomeSingular);
            return $"Há vendas para {FormatoMedia(total)} {descricaoTipo.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// Builds the sentence by concatenation, using the same singular-or-plural rule; e.g. 2.5
        /// gives "Cada cliente compra, em média, de 2.50" plus the lower-cased plural name.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            var descricaoTipo = ((total != 1) ? NomePlural : NomeSingular).ToLower();
            return "Cada cliente compra, em média, de " + FormatoMedia(total) + " " + descricaoTipo.ToLower();
        }
    }
}
