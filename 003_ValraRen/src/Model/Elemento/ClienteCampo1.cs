using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Each member either returns fixed metadata or builds a query over _virtualDatabase. The class
    /// keeps no state of its own besides that reference, so repeated calls see whatever the
    /// database collections hold at that moment.
    /// </summary>
    public class ClienteCampo1 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// The database's description for this element's type gives the singular name. It is used
        /// in help texts whenever a total equals exactly one.
        /// </summary>
        public string NomeSingular
        {
            get
            {
                // TipoBanco is nullable in the interface, so the null case falls back to an empty
                // string instead of calling the database lookup.
                if (TipoBanco != null)
                {
                    return _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value);
                }

                return "";
            }
        }

        /// <summary>
        /// Same lookup as NomeSingular but for the plural description. It also serves as Sigla and
        /// as the label for any total other than one.
        /// </summary>
        public string NomePlural
        {
            get
            {
                if (TipoBanco != null)
                {
                    return _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value);
                }

                return "";
            }
        }

        /// <summary>
        /// Each read performs a fresh FindResource lookup on Application.Current, so it needs a
        /// running WPF application whose resources define this key. FindResource throws when the
        /// key is absent.
        /// </summary>
        public ImageSource? Icone
        {
            get
            {
                return (ImageSource)Application.Current.FindResource("IconeCampoCliente1");
            }
        }

        /// <summary>
        /// Like Icone, this resolves the brush from application resources on every access. The cast
        /// assumes the resource is a SolidColorBrush.
        /// </summary>
        public SolidColorBrush Cor
        {
            get
            {
                return (SolidColorBrush)Application.Current.FindResource("CorIconeCampoCliente1");
            }
        }

        /// <summary>
        /// Both flags are constant true, so callers that check them always treat this element as
        /// usable for history and for data filters.
        /// </summary>
        public bool PermiteHistorico
        {
            get
            {
                return true;
            }
        }

        public bool PermiteFiltroDados
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// The database type tied to this element. The name properties pass it to the description
        /// lookups, so it must be a value the database's description methods recognise.
        /// </summary>
        public eTipo? TipoBanco
        {
            get
            {
                return eTipo.ClienteCampo1;
            }
        }

        /// <summary>
        /// The selection-type counterpart of TipoBanco, used where the element is chosen from a
        /// selection list rather than matched to a database type.
        /// </summary>
        public eTipoSelecao TipoElemento
        {
            get { return eTipoSelecao.ClienteCampo1; }
        }

        /// <summary>
        /// Totals are shown with no decimals using the current culture, for example 1234.6 becomes
        /// "1,235" under an en-US culture.
        /// </summary>
        public Func<double, string> FormatoTotal => (valor) => $"{valor:N0}";

        /// <summary>
        /// Averages keep two decimals in the current culture, for example 2.5 becomes "2.50" under
        /// an en-US culture.
        /// </summary>
        public Func<double, string> FormatoMedia => (valor) => $"{valor:N2}";

        public Type Type => typeof(int);

        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeCliente;

        /// <summary>
        /// This reads the database's type list on every access. First throws
        /// InvalidOperationException if no entry has TipoColuna equal to ClienteCampo1, and the
        /// Ativo flag of the first match decides access.
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.ClienteCampo1).Ativo;

        public bool RankingInvertido => false;

        public string Descricao => "Informação atrelada ao cliente";

        /// <summary>
        /// The abbreviation reuses the plural description, so it is empty whenever NomePlural is.
        /// </summary>
        public string Sigla => NomePlural;

        /// <summary>
        /// Set once in the constructor. Every query and description lookup below depends on it, and
        /// nothing here checks it for null.
        /// </summary>
        readonly Database _virtualDatabase;

        public ClienteCampo1(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Returns the full Campo1 collection when todasAsVendas is true and the plain collection
        /// otherwise. Nothing is filtered or joined.
        /// </summary>
        public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
        {
            return todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1;
        }

        /// <summary>
        /// Counts the records in ClientesCampos1 directly. Unlike the other overloads it does not
        /// look at sales at all.
        /// </summary>
        public double GetTotal()
        {
            var entidades = _virtualDatabase.ClientesCampos1;

            return entidades.Count();
        }

        /// <summary>
        /// Delegates with todasAsVendas set to false, so it reads ClientesForaPeriodo and
        /// VendasForaPeriodo.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Inner-joins clients to their sales, keeps sales with dataInicial &lt;= Emissao &lt;=
        /// dataFinal, and counts distinct Campo1ID values. Clients with no sales in range drop out.
        /// Example: clients A and B with Campo1ID 5 and C with 7 all buy in range, giving 2.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var total = clientes.Join
            (
                vendas,
                cliente => cliente.ID,
                venda => venda.ClienteID,
                (cliente, venda) => new { cliente, venda }
            ).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .Select(a => a.cliente.Campo1ID)
            .Distinct()
            .Count();

            return total;
        }

        /// <summary>
        /// Joins the caller's sales to ClientesForaPeriodo and counts distinct Campo1ID values
        /// among the buyers. No date filter is applied, so the given sales alone set the scope, and
        /// sales whose client is not in that collection add nothing.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var total = vendas.Join
            (
                _virtualDatabase.ClientesForaPeriodo,
                venda => venda.ClienteID,
                cliente => cliente.ID,
                (venda, cliente) => cliente.Campo1ID
            ).Distinct()
            .Count();

            return total;
        }

        #region Obsoletos da interface IElementoFiltro

        /// <summary>
        /// Passes todasAsVendas as false, which selects the ClientesCampos1, Clientes, Vendas and
        /// VendasProduto collections.
        /// </summary>
        [Obsolete("Este método não conta quantidades e filtra por venda sem produtos corretamente. Esse método mantém o bug, então deve ser usado apenas por métodos antigos. Recomenda-se usar o GetForaPeriodo.")]
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        [Obsolete("Este método não conta quantidades e e filtra por venda sem produtos corretamente. Esse método mantém o bug, então deve ser usado apenas por métodos antigos. Recomenda-se usar o GetForaPeriodo.")]
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            // The query chains three inner joins (Campo1 to clients, clients to sales, sales to
            // items) and then groups the items by Campo1 record. A Campo1 entry appears only if at
            // least one of its clients has a sale that has at least one item.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { a.cliente, a.clienteCampo1, venda }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.venda, a.cliente, a.clienteCampo1, vendaProduto }
            ).GroupBy(a => a.clienteCampo1, a => a.vendaProduto)
            .Select(g => new { ClienteCampo1 = g.Key, VendasProdutos = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.VendasProdutos);
        }

        /// <summary>
        /// Forwards to the three-argument overload with todasAsVendas false, so the …ForaPeriodo
        /// collections are used.
        /// </summary>
        [Obsolete("Este método não conta quantidades e filtra por Produto, o que retorna o valor por produto incorreto. Recomenda-se usar o GetForaPeriodo.")]
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        [Obsolete("Este método não conta quantidades e e filtra por venda sem produtos corretamente. Esse método mantém o bug, então deve ser usado apenas por métodos antigos. Recomenda-se usar o GetForaPeriodo.")]
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The joins match the undated overload, but the sources are the …ForaPeriodo
            // collections unless todasAsVendas is true. The Emissao range test runs after the
            // joins, so it sees each sale once per item row.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1ForaPeriodo).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { a.cliente, a.clienteCampo1, venda }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.venda, a.cliente, a.clienteCampo1, vendaProduto }
            ).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => a.clienteCampo1, a => a.vendaProduto)
            .Select(g => new { ClienteCampo1 = g.Key, VendasProdutos = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.VendasProdutos);
        }

        #endregion

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosClientesCampos1.Join
            (
                _virtualDatabase.TodosClientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { a.cliente, a.clienteCampo1, venda }
            ).Join
            (
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.venda, a.cliente, a.clienteCampo1, vendaProduto }
            ).GroupBy(a => a.clienteCampo1, a => a.vendaProduto)
            .Select(g => new { ClienteCampo1 = g.Key, VendasProdutos = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.VendasProdutos);
        }

        /// <summary>
        /// The options object picks the sales, client and Campo1 tables, which lets one method
        /// serve every scope. Each sale is grouped under its client's Campo1 record, and Campo1
        /// entries with no sales are absent from the dictionary.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            var vendas = options.GetTabelaVendas(_virtualDatabase);
            var clientes = options.GetTabela<VirtualDatabase.DataModel.Cliente>(_virtualDatabase);

            return options.GetTabela<ValraRen.VirtualDatabase.DataModel.ClienteCampo1>(_virtualDatabase).Join
            (
                clientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { a.cliente, a.clienteCampo1, venda }
            ).GroupBy(a => a.clienteCampo1, a => a.venda)
            .Select(g => new { ClienteCampo1 = g.Key, Vendas = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.Vendas);
        }

        #region Obsoletos da interface IElementoFiltro

        /// <summary>
        /// Delegates with todasAsVendas false, which selects ClientesCampos1, Clientes and Vendas.
        /// </summary>
        [Obsolete("Este método não conta quantidades e filtra por Produto, o que retorna o valor por produto incorreto. Recomenda-se usar o GetForaPeriodo.")]
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        [Obsolete("Este método não conta quantidades e filtra por Produto, o que retorna o valor por produto incorreto. Recomenda-se usar o GetForaPeriodo.")]
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            // Two inner joins link Campo1 to clients and clients to sales. The sales are then
            // grouped by Campo1 record with no date filter.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { venda, a.cliente, a.clienteCampo1 }
            ).GroupBy(a => a.clienteCampo1, a => a.venda)
            .Select(g => new { ClienteCampo1 = g.Key, Vendas = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.Vendas);
        }

        /// <summary>
        /// Forwards with todasAsVendas false, so the …ForaPeriodo collections are used together
        /// with the date range.
        /// </summary>
        [Obsolete("Este método não conta quantidades e filtra por venda sem produtos corretamente. Esse método mantém o bug, então deve ser usado apenas por métodos antigos. Recomenda-se usar o GetForaPeriodo.")]
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        [Obsolete("Este método não conta quantidades e filtra por venda sem produtos corretamente. Esse método mantém o bug, então deve ser usado apenas por métodos antigos. Recomenda-se usar o GetForaPeriodo.")]
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // After joining Campo1, clients and sales, only sales with Emissao inside the
            // inclusive range remain. A Campo1 entry whose clients have no sale in range does not
            // appear.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1ForaPeriodo).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { a.cliente, a.clienteCampo1, venda }
            ).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => a.clienteCampo1, a => a.venda)
            .Select(g => new { ClienteCampo1 = g.Key, Vendas = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.Vendas);
        }

        #endregion

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.TodosClientesCampos1.Join
            (
                _virtualDatabase.TodosClientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { venda, a.cliente, a.clienteCampo1 }
            ).GroupBy(a => a.clienteCampo1, a => a.venda)
            .Select(g => new { ClienteCampo1 = g.Key, Vendas = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.Vendas);
        }

        #region Obsoletos da interface IElementoFiltro

        /// <summary>
        /// Delegates with todasAsVendas false, which selects ClientesCampos1 and Clientes.
        /// </summary>
        [Obsolete("Esse método retorna apenas as chaves de clientes, ignorando as vendas. Recomenda-se utilizar o GetEntidades.")]
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        [Obsolete("Esse método retorna apenas as chaves de clientes, ignorando as vendas. Recomenda-se utilizar o GetEntidades.")]
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            // Groups clients under their Campo1 record without touching sales. Each client
            // therefore appears exactly once, and Campo1 entries with no clients are absent.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).GroupBy(a => a.clienteCampo1, a => a.cliente)
            .Select(g => new { ClienteCampo1 = g.Key, Clientes = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.Clientes);
        }

        /// <summary>
        /// Forwards with todasAsVendas false, so the …ForaPeriodo collections are read.
        /// </summary>
        [Obsolete("Esse método retorna apenas as chaves de clientes, ignorando as vendas e vendasProdutos. Recomenda-se utilizar o GwtEntidades.")]
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        [Obsolete("Esse método retorna apenas as chaves de clientes, ignorando as vendas e vendasProdutos. Recomenda-se utilizar o GwtEntidades.")]
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Because the sales join happens before grouping, a client appears once per qualifying
            // sale. For example, a client with three sales in range is listed three times under
            // its Campo1 record, which is why the totals below count distinct Campo1ID values.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1ForaPeriodo).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { a.cliente, a.clienteCampo1, venda }
            ).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => a.clienteCampo1, a => a.cliente)
            .Select(g => new { ClienteCampo1 = g.Key, Clientes = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.Clientes);
        }

        #endregion

        /// <summary>
        /// Uses the …ForaPeriodo Campo1 and client collections with the caller's sales. As in the
        /// dated overload, a client is repeated once per matching sale.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.ClientesCampos1ForaPeriodo.Join
            (
                _virtualDatabase.ClientesForaPeriodo,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                vendas,
                 a => a.cliente.ID,
                 venda => venda.ClienteID,
                 (a, venda) => new { a.cliente, a.clienteCampo1, venda }
            ).GroupBy(a => a.clienteCampo1, a => a.cliente)
            .Select(g => new { ClienteCampo1 = g.Key, Clientes = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.ClienteCampo1, x => x.Clientes);
        }

        /// <summary>
        /// Delegates with todasAsVendas false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// The grouping comes from the other element's GetClientesPorEntidade, so the keys are that
        /// element's entities. Each value counts the distinct Campo1ID values in the group, so
        /// repeated clients do not inflate it. Example: a group with A(5), A(5) and B(7) gives 2,
        /// boxed as object.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            return elemento.GetClientesPorEntidade(todasAsVendas)
                .Select(x => new { Elemento = x.Key, ClientesCampos1 = x.Value.Select(cliente => cliente.Campo1ID).Distinct().Count() })
                .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos1);
        }

        /// <summary>
        /// Delegates with todasAsVendas false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The same distinct count, taken over the other element's date-filtered client groups. An
        /// entity with no clients in range has no entry rather than a zero.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            return elemento.GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new { Elemento = x.Key, ClientesCampos1 = x.Value.Select(cliente => cliente.Campo1ID).Distinct().Count() })
                .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos1);
        }

        /// <summary>
        /// The same distinct count, taken over the other element's client groups built from the
        /// caller's sales and items.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return elemento.GetClientesPorEntidade(vendas, vendasProdutos)
                .Select(x => new { Elemento = x.Key, ClientesCampos1 = x.Value.Select(cliente => cliente.Campo1ID).Distinct().Count() })
                .ToDictionary(x => x.Elemento, x => (object)x.ClientesCampos1);
        }

        #region Obsoletos da interface IElementoFiltro

        /// <summary>
        /// Delegates with todasAsVendas false.
        /// </summary>
        [Obsolete("Recomenda-se o uso do GetVendasProdutosPorEntidade(todasAsVendas).")]
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        [Obsolete("Esse método não conta quantidades e e filtra por venda sem produtos corretamente. Esse método mantém o bug, então deve ser usado apenas por métodos antigos. Recomenda-se usar o GetVendasProdutosPorEntidade.")]
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            // Returns flat (Campo1 entity, sale item) pairs without grouping. The query is
            // deferred, so the joins run each time the result is enumerated, against whatever the
            // collections hold at that moment.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { venda, a.cliente, a.clienteCampo1 }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.venda, a.cliente, a.clienteCampo1, vendaProduto }
            ).Select(a => ((Entidade)a.clienteCampo1, a.vendaProduto));
        }

        /// <summary>
        /// Forwards with todasAsVendas false, so the …ForaPeriodo collections are used with the
        /// range.
        /// </summary>
        [Obsolete("Esse método não conta quantidades e filtra por Produto, o que retorna o valor por produto incorreto. Recomenda-se usar o GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas) ou o GetForaPeriodo.")]
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        [Obsolete("Esse método não conta quantidades e e filtra por venda sem produtos corretamente. Esse método mantém o bug, então deve ser usado apenas por métodos antigos. Recomenda-se usar o GetVendasProdutosPorEntidade.")]
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Same join chain as the undated version, plus the inclusive Emissao test. A Campo1
            // entity repeats once for every item of every sale in range.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1ForaPeriodo).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new { venda, a.cliente, a.clienteCampo1 }
            ).Join
            (
                todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.venda, a.cliente, a.clienteCampo1, vendaProduto }
            ).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .Select(a => ((Entidade)a.clienteCampo1, a.vendaProduto));
        }

        #endregion

        /// <summary>
        /// Pairs each item of the caller's sales with the buyer's Campo1 record, using the
        /// …ForaPeriodo Campo1 and client collections. Items whose sale or client is not found
        /// there are dropped.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.ClientesCampos1ForaPeriodo.Join
            (
                _virtualDatabase.ClientesForaPeriodo,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
               vendas,
               a => a.cliente.ID,
               venda => venda.ClienteID,
               (a, venda) => new { a.cliente, a.clienteCampo1, venda }
            ).Join
            (
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a.venda, a.cliente, a.clienteCampo1, vendaProduto }
            ).Select(a => ((Entidade)a.clienteCampo1, a.vendaProduto));
        }

        /// <summary>
        /// Delegates with todasAsVendas false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            // Pairs each client with its Campo1 record. Sales are not consulted, so every client
            // whose Campo1ID matches appears exactly once.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => ((Entidade)clienteCampo1, cliente)
            );
        }

        /// <summary>
        /// Forwards with todasAsVendas false.
        /// </summary>
        [Obsolete("Recomenda-se o uso do GetQueryVendasProdutosTeste(dataInicial, dataFinal, todasAsVendas)")]
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        [Obsolete("Esse método retorna apenas as chaves de clientes, ignorando as vendas e vendasProdutos. Recomenda-se utilizar o GwtEntidades.")]
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Collecting distinct buyer IDs into an array first means the later join matches each
            // client at most once. This avoids the one-row-per-sale repetition that the dated
            // GetClientesPorEntidade produces.
            var clienteIDs = (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo).Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                .Select(x => x.ClienteID)
                .Distinct()
                .ToArray();

            // Joins Campo1 records to clients and then to the prepared ID list. The result keeps
            // only clients who bought inside the range, each paired with its Campo1 entity.
            return (todasAsVendas ? _virtualDatabase.TodosClientesCampos1 : _virtualDatabase.ClientesCampos1ForaPeriodo).Join
            (
                todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                clienteIDs,
                a => a.cliente.ID,
                clienteID => clienteID,
                (a, clienteID) => ((Entidade)a.clienteCampo1, a.cliente)
            );
        }

        /// <summary>
        /// Same approach as the dated overload, but the distinct buyer IDs come from the caller's
        /// sales instead of a date filter.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var clienteIDs = vendas.Select(x => x.ClienteID)
                .Distinct()
                .ToArray();

            return (_virtualDatabase.ClientesCampos1ForaPeriodo).Join
            (
                _virtualDatabase.ClientesForaPeriodo,
                clienteCampo1 => clienteCampo1.ID,
                cliente => cliente.Campo1ID,
                (clienteCampo1, cliente) => new { clienteCampo1, cliente }
            ).Join
            (
                clienteIDs,
                a => a.cliente.ID,
                clienteID => clienteID,
                (a, clienteID) => ((Entidade)a.clienteCampo1, a.cliente)
            );
        }

        #region Diversos Métodos de Ajuda

        /// <summary>
        /// Joins current sales to clients and groups each row's Campo1ID under the period that
        /// getPeriodo returns for the sale's Emissao. Each period then gets its distinct count.
        /// Example: January sales by clients with Campo1ID 5, 5 and 7 give January = 2. Periods
        /// with no sales are absent.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas.Join
                (
                    _virtualDatabase.Clientes,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente }
                ).GroupBy
                (
                    a => getPeriodo(a.venda.Emissao),
                    a => a.cliente.Campo1ID
                )
                .Select(g => new { Periodo = g.Key, Campo1 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo1);
        }

        /// <summary>
        /// Uses the …ForaPeriodo sales and clients and keeps sales with Emissao inside the
        /// inclusive range before computing periods. getPeriodo is called once per surviving row.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return _virtualDatabase.VendasForaPeriodo.Join
                (
                    _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente }
                ).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy
                (
                    a => getPeriodo(a.venda.Emissao),
                    a => a.cliente.Campo1ID
                )
                .Select(g => new { Periodo = g.Key, Campo1 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo1);
        }

        /// <summary>
        /// Groups the caller's sales by period with no date filter, counting distinct Campo1ID
        /// values among buyers found in ClientesForaPeriodo.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.Join
                (
                    _virtualDatabase.ClientesForaPeriodo,
                    venda => venda.ClienteID,
                    cliente => cliente.ID,
                    (venda, cliente) => new { venda, cliente }
                ).GroupBy
                (
                    a => getPeriodo(a.venda.Emissao),
                    a => a.cliente.Campo1ID
                )
                .Select(g => new { Periodo = g.Key, Campo1 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo1);
        }

        /// <summary>
        /// The exact comparison with 1 chooses the singular name, and any other value, including 0
        /// or 1.0000001, takes the plural. The name is lower-cased with the current culture.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            var sigla = total == 1 ? NomeSingular : NomePlural;

            return $"Houve vendas para {FormatoTotal(total)} {sigla.ToLower()} no período.";
        }

        /// <summary>
        /// Averages go through FormatoMedia, so 1.5 shows as "1.50" with the plural name. Only
        /// exactly 1 uses the singular.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            var sigla = total == 1 ? NomeSingular : NomePlural;

            return $"Há vendas para {FormatoMedia(total)} {sigla.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// Always returns an empty string, so callers receive no per-client help text for this
        /// element.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }
        #endregion
    }
}
