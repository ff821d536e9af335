/*
 * Describes the branch dimension of the sales data through display properties (names, icon,
 * colour, number formats) and query methods that join branches to sales, then sales to product
 * lines or to clients, and group the rows per branch. Every collection and type name comes from
 * the Database given to the constructor. That reference is held read-only, so each call reads the
 * collections as they are at that moment. Most query families have a parameterless or two-date
 * form that passes todasAsVendas as false, and a form where that flag switches the sources between
 * the Todas* collections and the default ones. The date-range forms read the ...ForaPeriodo
 * collections when the flag is false and keep sales whose Emissao falls within both dates
 * inclusive, and further overloads work on sales lists supplied by the caller.
 */
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace ValraRen.Model.Elemento
{
    public class Filial : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Source of every collection read below. It is assigned once by the constructor, and a
        /// null argument is not rejected there, so the first member that reads it would throw
        /// NullReferenceException.
        /// </summary>
        private readonly Database _virtualDatabase;
        /// <summary>
        /// TipoBanco is always eTipo.Filial here, so HasValue is always true and the name always
        /// comes from the database.
        /// </summary>
        public string NomeSingular => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
        public string NomePlural => TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

        /// <summary>
        /// Resolved from the application's WPF resources on every read, with no caching.
        /// FindResource throws if the key is absent, and the cast throws if the resource has
        /// another type, so both keys must exist before these properties are read.
        /// </summary>
        public System.Windows.Media.ImageSource Icone => (System.Windows.Media.ImageSource)System.Windows.Application.Current.FindResource("IconeFiliais");

        public System.Windows.Media.SolidColorBrush Cor => (System.Windows.Media.SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeFiliais");

        public bool PermiteHistorico => true;

        public bool PermiteFiltroDados => true;

        public Cyreren.Services.Model.eTipo? TipoBanco => Cyreren.Services.Model.eTipo.Filial;

        public Views.Controls.PopupSelecao.eTipoSelecao TipoElemento => Views.Controls.PopupSelecao.eTipoSelecao.Filial;

        /// <summary>
        /// N0 rounds to a whole number and N2 keeps two decimals, both using the current culture's
        /// separators. For example, 1234.567 becomes 1,235 and 1,234.57 under an English culture.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => $"{valor:N0}";
        public Func<double, string> FormatoMedia => (valor) => $"{valor:N2}";
        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDePedido;

        /// <summary>
        /// Returns the Ativo flag of the first Tipos entry whose TipoColuna is Filial. First throws
        /// InvalidOperationException when no entry matches.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == Cyreren.Services.Model.eTipo.Filial).Ativo;

        public bool RankingInvertido => false;
        public string Descricao => "A filial de sua empresa em que foi gerado o pedido";

        /// <summary>
        /// Shares the plural name, so Sigla follows the type description held in the database.
        /// </summary>
        public string Sigla => NomePlural;

        public Filial(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// The flag picks TodasFiliais over Filiais, and the chosen collection is returned as the
        /// database holds it, with no filtering.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.Filiais;
        }

        /// <summary>
        /// Counts the entries of Filiais, so a branch counts even without sales. The other GetTotal
        /// overloads count distinct FilialID values among sales instead.
        /// </summary>
        public double GetTotal()
        {
            return _virtualDatabase.Filiais.Count();
        }

        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// With the flag false this reads VendasForaPeriodo, keeps sales whose Emissao lies within
        /// the closed range and counts distinct FilialID values. Example: sales at branches 1, 1
        /// and 2 inside the range give 2. A start date after the end date matches nothing and
        /// yields 0.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo)
                .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                .Select(x => x.FilialID).Distinct()
                .Count();
        }

        /// <summary>
        /// Counts distinct FilialID values in the given sales. For example, 3, 3, 7 gives 2, and an
        /// empty list gives 0.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.Select(x => x.FilialID).Distinct().Count();
        }
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        /// <summary>
        /// Two inner joins link branch to sale by FilialID and sale to product line by VendaID. A
        /// branch without sales, a sale whose FilialID matches no branch and a sale without product
        /// lines all drop out.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.Filiais)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto,
                    venda => venda.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto });

            // Groups on the branch object under its default equality and uses it, cast to
            // Entidade, as the key. Grouping has already made the keys distinct, so ToDictionary
            // meets no duplicates.
            return query.GroupBy(x => x.venda.filial).Select(g => new
            {
                Filial = g.Key,
                VendasProdutos = g.Select(x => x.vendaProduto)
            }).ToDictionary(x => (Entidade)x.Filial, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Uses the same join chain as the bool form. With the flag false, every source is a
        /// ...ForaPeriodo collection.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.FiliaisForaPeriodo)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto });

            // The range is applied after both joins, to the sale's Emissao. A product line is kept
            // exactly when its sale falls between the two dates, and a branch with no such lines
            // is absent from the result.
            return query.Where(x => x.venda.venda.Emissao >= dataInicial && x.venda.venda.Emissao <= dataFinal)
                .GroupBy(x => x.venda.filial).Select(g => new
                {
                    Filial = g.Key,
                    VendasProdutos = g.Select(x => x.vendaProduto)
                }).ToDictionary(x => (Entidade)x.Filial, x => x.VendasProdutos);
        }

        /// <summary>
        /// Branches come from TodasFiliais, while the sales and product lines come from the caller,
        /// so the supplied lists decide which rows count.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query =
                (_virtualDatabase.TodasFiliais)
                .Join(vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(vendasProdutos,
                    venda => venda.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto });

            return query.GroupBy(x => x.venda.filial).Select(g => new
            {
                Filial = g.Key,
                VendasProdutos = g.Select(x => x.vendaProduto)
            }).ToDictionary(x => (Entidade)x.Filial, x => x.VendasProdutos);
        }

        /// <summary>
        /// The options object supplies both the branch table and the sales table from the database.
        /// Only the join on FilialID and the grouping per branch happen here.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            var vendas = options.GetTabelaVendas(_virtualDatabase);
            var query = options.GetTabela<ValraRen.VirtualDatabase.DataModel.Filial>(_virtualDatabase).Join(vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda }
                );
            return query.GroupBy(x => x.filial).Select(g => new
            {
                Filial = g.Key,
                Vendas = g.Select(x => x.venda)
            }).ToDictionary(x => (Entidade)x.Filial, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        /// <summary>
        /// A single join lists each of the branch's sales once. Branches without sales are left out
        /// of the dictionary.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.Filiais)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda });

            return query.GroupBy(x => x.filial).Select(g => new
            {
                Filial = g.Key,
                Vendas = g.Select(x => x.venda)
            }).ToDictionary(x => (Entidade)x.Filial, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The range filter sits between the join and the grouping. A branch whose sales all fall
        /// outside the range therefore disappears, rather than appearing with an empty list.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.FiliaisForaPeriodo)
                .Join(
                    todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Where(x => x.venda.Emissao >= dataInicial && x.venda.Emissao <= dataFinal);

            return query.GroupBy(x => x.filial).Select(g => new
            {
                Filial = g.Key,
                Vendas = g.Select(x => x.venda)
            }).ToDictionary(x => (Entidade)x.Filial, x => x.Vendas);
        }

        /// <summary>
        /// Groups the caller's sales under branches from TodasFiliais. A sale whose FilialID is not
        /// in TodasFiliais is dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query =
                (_virtualDatabase.TodasFiliais)
                .Join(vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda });

            return query.GroupBy(x => x.filial).Select(g => new
            {
                Filial = g.Key,
                Vendas = g.Select(x => x.venda)
            }).ToDictionary(x => (Entidade)x.Filial, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// The second join links each sale to its client by ClienteID. A sale whose client is
        /// missing from the chosen client collection is dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.Filiais)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes,
                    venda => venda.venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente });

            // No Distinct is applied, so a client appears once per joined sale. A client with
            // three sales at a branch is listed three times under that branch.
            return query.GroupBy(x => x.venda.filial).Select(g => new
            {
                Filial = g.Key,
                Clientes = g.Select(x => x.cliente)
            }).ToDictionary(x => (Entidade)x.Filial, x => x.Clientes);
        }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// With the flag false, branches, sales and clients all come from the ...ForaPeriodo
        /// collections. The Emissao range is then tested before grouping.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.FiliaisForaPeriodo)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente });

            return query.Where(x => x.venda.venda.Emissao >= dataInicial && x.venda.venda.Emissao <= dataFinal)
                .GroupBy(x => x.venda.filial).Select(g => new
                {
                    Filial = g.Key,
                    Clientes = g.Select(x => x.cliente)
                }).ToDictionary(x => (Entidade)x.Filial, x => x.Clientes);
        }
        /// <summary>
        /// Branches and clients come from FiliaisForaPeriodo and ClientesForaPeriodo, so a supplied
        /// sale counts only if its branch and its client are in those collections.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query =
                _virtualDatabase.FiliaisForaPeriodo
                .Join(vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(_virtualDatabase.ClientesForaPeriodo,
                    venda => venda.venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente });

            return query.GroupBy(x => x.venda.filial).Select(g => new
            {
                Filial = g.Key,
                Clientes = g.Select(x => x.cliente)
            }).ToDictionary(x => (Entidade)x.Filial, x => x.Clientes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }
        /// <summary>
        /// Asks another element for its sales per entity, then counts how many distinct branches
        /// each entity's sales came from. Example: an entity whose sales have FilialID 1, 2, 2 maps
        /// to 2. The counts are boxed to fit the object-valued dictionary.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento.GetVendasPorEntidade(todasAsVendas).Select(x => new
            {
                Elemento = x.Key,
                Filiais = x.Value.Select(venda => venda.FilialID).Distinct().Count()
            }).ToDictionary(x => x.Elemento, x => (object)x.Filiais);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The other element applies the date range and the flag while grouping its sales. Only the
        /// count of distinct branches is taken here.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x => new
            {
                Elemento = x.Key,
                Filiais = x.Value.Select(venda => venda.FilialID).Distinct().Count()
            }).ToDictionary(x => x.Elemento, x => (object)x.Filiais);
        }
        /// <summary>
        /// The supplied lists go directly to the other element, which decides the grouping. The
        /// count of distinct branches is then taken per entity.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetVendasPorEntidade(vendas, vendasProdutos).Select(x => new
            {
                Elemento = x.Key,
                Filiais = x.Value.Select(venda => venda.FilialID).Distinct().Count()
            }).ToDictionary(x => x.Elemento, x => (object)x.Filiais);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Returns a deferred query that runs the joins again against the current collections each
        /// time it is enumerated. There is one tuple per product line, so a branch repeats once for
        /// each line it sold.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.Filiais)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto,
                    venda => venda.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => ((Entidade)venda.filial, vendaProduto));

            return query;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The Emissao filter runs per joined row during enumeration. With the flag false, the
        /// sources are the ...ForaPeriodo collections.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.FiliaisForaPeriodo)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto });

            return query.Where(x => x.venda.venda.Emissao >= dataInicial && x.venda.venda.Emissao <= dataFinal)
                .Select(x => ((Entidade)x.venda.filial, x.vendaProduto));
        }
        /// <summary>
        /// Deferred like the others, so changes to the supplied sequences made before enumeration
        /// are reflected in the result.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.FiliaisForaPeriodo
                .Join(vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(vendasProdutos,
                    venda => venda.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => ((Entidade)venda.filial, vendaProduto));
        }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.Filiais)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes,
                    venda => venda.venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente });

            // Grouping on the anonymous branch-and-client pair compares both members, so repeat
            // sales collapse. Two sales by the same client at the same branch produce one tuple.
            return query.GroupBy(x => new { x.venda.filial, x.cliente }, x => x.venda.venda)
                .Select(g => ((Entidade)g.Key.filial, g.Key.cliente));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var query =
                (todasAsVendas ? _virtualDatabase.TodasFiliais : _virtualDatabase.FiliaisForaPeriodo)
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente });

            // This form does not group, so each sale within the range yields its own tuple. A
            // client with two such sales at a branch appears twice.
            var query2 = query.Where(x => x.venda.venda.Emissao >= dataInicial && x.venda.venda.Emissao <= dataFinal);
            return query2.Select(x => ((Entidade)x.venda.filial, x.cliente));
        }
        /// <summary>
        /// Produces one tuple per supplied sale whose branch is in FiliaisForaPeriodo and whose
        /// client is in ClientesForaPeriodo.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.FiliaisForaPeriodo
                .Join(vendas,
                    filial => filial.ID,
                    venda => venda.FilialID,
                    (filial, venda) => new { filial, venda })
                .Join(_virtualDatabase.ClientesForaPeriodo,
                    venda => venda.venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => ((Entidade)venda.filial, cliente));
        }
        /// <summary>
        /// Maps each sale date to a period through getPeriodo and counts the distinct FilialID
        /// values per period. Example: if a period holds sales at branches 1, 1 and 4, it maps to
        /// 2. Only periods with sales appear.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            var query = _virtualDatabase.Vendas.GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.FilialID);

            var lista = query.Select(g => new
            {
                Periodo = g.Key,
                Filiais = g.Distinct().Count()
            });

            return lista.ToDictionary(x => x.Periodo, x => (object)x.Filiais);
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Filtering to the inclusive range before grouping means a period with no sales in the
            // range is absent from the result, not mapped to 0.
            var query = _virtualDatabase.VendasForaPeriodo.Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal).GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.FilialID);

            var lista = query.Select(g => new
            {
                Periodo = g.Key,
                Filiais = g.Distinct().Count()
            });

            return lista.ToDictionary(x => x.Periodo, x => (object)x.Filiais);
        }

        /// <summary>
        /// Groups the caller's sales the same way. An empty list gives an empty dictionary.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var query = vendas.GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.FilialID);

            var lista = query.Select(g => new
            {
                Periodo = g.Key,
                Filiais = g.Distinct().Count()
            });

            return lista.ToDictionary(x => x.Periodo, x => (object)x.Filiais);
        }

        /// <summary>
        /// Chooses the singular name only when the raw double equals 1 exactly. So 0 and 2 take the
        /// plural, and 0.6 also takes the plural even though N0 prints it as 1.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            string nome = total != 1 ? NomePlural : NomeSingular;
            return $"Há {FormatoTotal(total)} {nome.ToLower()} com vendas no período.";
        }

        /// <summary>
        /// Follows the same singular rule with two decimals. For example, 2.5 prints as 2.50 under
        /// an English culture and takes the plural name.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            string nome = total != 1 ? NomePlural : NomeSingular;
            return $"Há vendas de {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// Uses the same test on the unrounded value, so 1.004, which N2 shows as 1.00, still takes
        /// the plural name.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            string nome = total != 1 ? NomePlural : NomeSingular;
            return $"Cada cliente compra, em média, de {FormatoMedia(total)} {nome.ToLower()}";
        }
    }
}
