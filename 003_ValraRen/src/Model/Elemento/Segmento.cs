/*
 * Describes segments as an analysis element. It supplies display metadata (names, icon, colour,
 * number formats, help texts) and answers count and grouping queries by reading the segment, sale,
 * sale-product and client collections of the injected Database. Most query families come in three
 * shapes: a parameterless or flag-taking form, a form that filters sales inclusively on Emissao
 * between two dates, and a form that works on sale lists supplied by the caller. Segments are
 * linked to sales by SegmentoID, sales to sale products by VendaID and sales to clients by
 * ClienteID, always as inner joins, so a segment with no matching sale never becomes a key. Totals
 * are distinct SegmentoID counts over sales, except for the parameterless GetTotal, which counts
 * the segment collection itself.
 */
using ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ValraRen.Views.Controls;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using ValraRen.Helpers;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento
{
    #region Classe principal

    /// <summary>
    /// Inside this namespace the bare name Segmento resolves to this class, which is why the
    /// data-model segment is always written as VirtualDatabase.DataModel.Segmento. The only state
    /// is the database reference, so each call recomputes its result from the collections the
    /// database returns at that moment.
    /// </summary>
    public class Segmento : IElemento, IElementoFiltro
    {
        // Dependências
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;

        #region Propriedades

        /// <summary>
        /// Singular display name looked up in the database for TipoBanco, with an empty string when
        /// TipoBanco has no value.
        /// </summary>
        public string NomeSingular
        {
            get
            {
                if (TipoBanco.HasValue)
                    return _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value);
                return "";
            }
        }

        /// <summary>
        /// Plural display name, looked up the same way; it also feeds Sigla and every help text
        /// whose total is not exactly 1.
        /// </summary>
        public string NomePlural
        {
            get
            {
                if (TipoBanco.HasValue)
                    return _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value);
                return "";
            }
        }

        /// <summary>
        /// Resolved from application resources on every read. FindResource throws when the key is
        /// missing, and Application.Current must exist, so this only works inside a running WPF
        /// application.
        /// </summary>
        public ImageSource Icone
        {
            get { return (ImageSource)Application.Current.FindResource("IconeSegmentos"); }
        }

        /// <summary>
        /// The resource is cast directly to SolidColorBrush, so a resource of any other brush type
        /// makes this getter throw InvalidCastException.
        /// </summary>
        public SolidColorBrush Cor
        {
            get { return (SolidColorBrush)Application.Current.FindResource("CorIconeSegmentos"); }
        }

        public bool PermiteHistorico
        {
            get { return true; }
        }

        public bool PermiteFiltroDados
        {
            get { return true; }
        }

        /// <summary>
        /// Fixed to the Segmento type, which keeps the name lookups and the meaning of this element
        /// tied to one database type.
        /// </summary>
        public Cyreren.Services.Model.eTipo? TipoBanco
        {
            get { return Cyreren.Services.Model.eTipo.Segmento; }
        }

        /// <summary>
        /// Selection kind reported to the popup selection controls for this element.
        /// </summary>
        public eTipoSelecao TipoElemento
        {
            get { return eTipoSelecao.Segmento; }
        }

        /// <summary>
        /// N0 rounds to a whole number and inserts group separators of the current culture; under
        /// en-US, 1234.6 becomes "1,235".
        /// </summary>
        public Func<double, string> FormatoTotal => delegate (double valor) { return string.Format("{0:N0}", valor); };
        /// <summary>
        /// N2 keeps two decimals; under en-US, 2.5 becomes "2.50" and 1.004 becomes "1.00".
        /// </summary>
        public Func<double, string> FormatoMedia => delegate (double valor) { return string.Format("{0:N2}", valor); };

        /// <summary>
        /// Values produced for this element are integer counts, in line with the distinct-count
        /// totals below.
        /// </summary>
        public Type Type { get => typeof(int); }

        public eEstiloTotalColuna EstiloTotalColuna { get => eEstiloTotalColuna.Numerico; }

        public eCategoriaElemento CategoriaElemento { get => eCategoriaElemento.CaracteristicaDePedido; }

        /// <summary>
        /// Reads the Ativo flag of the first Tipos entry whose TipoColuna is Segmento. First throws
        /// InvalidOperationException when no entry matches, so the database must list this type for
        /// the getter to succeed.
        /// </summary>
        public bool PossuiAcesso
        {
            get
            {
                return _virtualDatabase.Tipos.First(x => x.TipoColuna == Cyreren.Services.Model.eTipo.Segmento).Ativo;
            }
        }

        public bool RankingInvertido => false;

        public string Descricao => "Informação atrelada ao pedido";

        /// <summary>
        /// Short label reuses the plural name, so it changes whenever the database description
        /// changes.
        /// </summary>
        public string Sigla => NomePlural;

        #endregion

        #region Construtor

        /// <summary>
        /// Only stores the database; nothing is queried until a member is read.
        /// </summary>
        public Segmento(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            // Atribuições
            _virtualDatabase = virtualDatabase;
        }

        #endregion

        #region Entidade

        public IEnumerable<VirtualDatabase.DataModel.Entidade> GetEntidades(bool todasAsVendas)
        {
            if (!todasAsVendas) return _virtualDatabase.Segmentos;
            return _virtualDatabase.TodosSegmentos;
        }

        #endregion

        #region Total

        /// <summary>
        /// Counts entries of Segmentos directly. A segment therefore counts here even if no sale
        /// references it, and no flag or date choice applies.
        /// </summary>
        public double GetTotal()
        {
            // Total
            var total = _virtualDatabase.Segmentos.Count();

            // Retorno
            return total;
        }

        /// <summary>
        /// Shorthand for the date-range overload with todasAsVendas set to false.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotal(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Counts distinct SegmentoID values among sales whose Emissao lies within the inclusive
        /// range, read from VendasForaPeriodo when the flag is false and from TodasVendas when
        /// true. Example: three sales in the range with SegmentoIDs 5, 5 and 8 give 2, and a sale
        /// dated exactly dataFinal is still counted.
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Total
            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.VendasForaPeriodo;
            else vendas = _virtualDatabase.TodasVendas;
            // A segment with no sale in the range adds nothing, and a range with dataInicial after
            // dataFinal matches no sale and yields 0.
            var total = vendas.Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal).Select(x => x.SegmentoID).Distinct().Count();

            // Retorno
            return total;
        }

        /// <summary>
        /// Counts distinct SegmentoID values in the supplied sales: an empty list gives 0, and a
        /// null list makes Select throw ArgumentNullException.
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas.Select(x => x.SegmentoID).Distinct().Count();
        }

        #endregion

        #region VendaProdutos

        /// <summary>
        /// Shorthand for the flag overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.VendaProduto>> GetVendasProdutosPorEntidade()
        {
            return GetVendasProdutosPorEntidade(false);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.Segmentos;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.Vendas;
            else vendas = _virtualDatabase.TodasVendas;

            // Inner join: a segment without sales, or a sale whose SegmentoID matches no listed
            // segment, is dropped at this step.
            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos;
            if (!todasAsVendas) vendasProdutos = _virtualDatabase.VendasProduto;
            else vendasProdutos = _virtualDatabase.TodasVendasProduto;

            // Each sale product lands once under its sale's segment, so a sale with three products
            // contributes three rows to that segment, and a sale with no products contributes
            // none.
            var query2 = from a in query
                         join vendaProduto in vendasProdutos on a.venda.ID equals vendaProduto.VendaID
                         select new { a, vendaProduto };


            // Agrupamento
            var agrupados = from a in query2
                            group a.vendaProduto by a.a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               // GroupBy and ToDictionary both use default equality on the
                               // segment, so the keys produced here are unique and the conversion
                               // below cannot meet a duplicate. Each value is a deferred
                               // projection over a grouping that is already complete once
                               // ToDictionary has run.
                               Segmento = g.Key,

                               VendasProdutos = from x in g
                                                select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.VendasProdutos);
        }

        /// <summary>
        /// Shorthand for the date-range overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.SegmentosForaPeriodo;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.VendasForaPeriodo;
            else vendas = _virtualDatabase.TodasVendas;

            // Query 
            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos;
            if (!todasAsVendas) vendasProdutos = _virtualDatabase.VendasProdutoForaPeriodo;
            else vendasProdutos = _virtualDatabase.TodasVendasProduto;

            // Query 2
            var query2 = from a in query
                         join vendaProduto in vendasProdutos on a.venda.ID equals vendaProduto.VendaID
                         where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
                         select new { a, vendaProduto };

            // Agrupamento
            var agrupados = from a in query2
                            group a.vendaProduto by a.a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               // A segment whose sales all fall outside the range gets no key at
                               // all, not a key with an empty list.
                               Segmento = g.Key,

                               VendasProdutos = from x in g
                                                select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.VendasProdutos);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // Query 
            var query = from segmento in _virtualDatabase.TodosSegmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            // Query 2
            var query2 = from a in query
                         join vendaProduto in vendasProdutos on a.venda.ID equals vendaProduto.VendaID
                         select new { a, vendaProduto };

            // Agrupamento
            var agrupados = from a in query2
                            group a.vendaProduto by a.a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               // One key for each segment that has at least one matched sale
                               // product in the supplied lists.
                               Segmento = g.Key,

                               VendasProdutos = from x in g
                                                select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.VendasProdutos);
        }

        #endregion

        #region Venda

        /// <summary>
        /// Both the segment table and the sale table come from options, so which rows take part
        /// depends on ConsultaBancoOptions. Each matched sale is then grouped under its segment.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            // Read once here and reused as the inner side of the join below.
            var vendas = options.GetTabelaVendas(_virtualDatabase);

            // Query 
            var query = from segmento in options.GetTabela<VirtualDatabase.DataModel.Segmento>(_virtualDatabase)
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            // Agrupamento
            var agrupados = from a in query
                            group a.venda by a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               // Only segments with at least one matched sale become keys.
                               Segmento = g.Key,

                               Vendas = from x in g
                                        select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.Vendas);
        }

        /// <summary>
        /// Shorthand for the flag overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.Segmentos;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.Vendas;
            else vendas = _virtualDatabase.TodasVendas;

            // Query 
            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            // Agrupamento
            var agrupados = from a in query
                            group a.venda by a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               // Keys are the segments that matched at least one sale; values keep
                               // the sales in the order the join produced them.
                               Segmento = g.Key,

                               Vendas = from x in g
                                        select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.Vendas);
        }

        /// <summary>
        /// Shorthand for the date-range overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.SegmentosForaPeriodo;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.VendasForaPeriodo;
            else vendas = _virtualDatabase.TodasVendas;

            // Query 
            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                        select new { segmento, venda };

            // Agrupamento
            var agrupados = from a in query
                            group a.venda by a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               // A segment with no sale inside the range is absent from the
                               // result.
                               Segmento = g.Key,

                               Vendas = from x in g
                                        select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.Vendas);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade(IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // Query 
            var query = from segmento in _virtualDatabase.TodosSegmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            // Agrupamento
            var agrupados = from a in query
                            group a.venda by a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               Segmento = g.Key,

                               Vendas = from x in g
                                        select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.Vendas);
        }

        #endregion

        #region Cliente

        /// <summary>
        /// Shorthand for the flag overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Maps each segment to the clients of its sales by joining segments to sales on SegmentoID
        /// and sales to clients on ClienteID. Clients are not de-duplicated: a client with three
        /// sales in one segment appears three times in that segment's list, so a client count needs
        /// Distinct on top.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.Segmentos;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.Vendas;
            else vendas = _virtualDatabase.TodasVendas;

            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes;
            if (!todasAsVendas) clientes = _virtualDatabase.Clientes;
            else clientes = _virtualDatabase.TodosClientes;

            // A sale whose ClienteID matches no client in the chosen collection drops out here. It
            // takes its segment with it if that was the segment's only sale.
            var query2 = from a in query
                         join cliente in clientes on a.venda.ClienteID equals cliente.ID
                         select new { a, cliente };

            // Agrupamento
            var agrupados = from a in query2
                            group a.cliente by a.a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               // Keys are segments that kept at least one sale with a matching
                               // client.
                               Segmento = g.Key,

                               Clientes = from x in g
                                          select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.Clientes);
        }

        /// <summary>
        /// Shorthand for the date-range overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }

        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.SegmentosForaPeriodo;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.VendasForaPeriodo;
            else vendas = _virtualDatabase.TodasVendas;

            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes;
            if (!todasAsVendas) clientes = _virtualDatabase.ClientesForaPeriodo;
            else clientes = _virtualDatabase.TodosClientes;

            var query2 = from a in query
                         join cliente in clientes on a.venda.ClienteID equals cliente.ID
                         where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
                         select new { a, cliente };

            // Agrupamento
            var agrupados = from a in query2
                            group a.cliente by a.a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               // A client appears once per sale inside the range, so repeat buyers
                               // repeat in the list.
                               Segmento = g.Key,

                               Clientes = from x in g
                                          select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.Clientes);
        }

        /// <summary>
        /// The caller supplies the sales; segments come from SegmentosForaPeriodo and clients from
        /// ClientesForaPeriodo. A supplied sale is kept only if both its segment and its client are
        /// found in those collections.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // Query 
            var query = from segmento in _virtualDatabase.SegmentosForaPeriodo
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            // Query 2
            var query2 = from a in query
                         join cliente in _virtualDatabase.ClientesForaPeriodo on a.venda.ClienteID equals cliente.ID
                         select new { a, cliente };

            // Agrupamento
            var agrupados = from a in query2
                            group a.cliente by a.a.segmento;

            // Projeção
            var projecao = from g in agrupados
                           select new
                           {
                               Segmento = g.Key,

                               Clientes = from x in g
                                          select x
                           };

            // Retorno
            return projecao.ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Segmento, x => x.Clientes);
        }

        #endregion

        #region Tabela Dinamica

        /// <summary>
        /// Shorthand for the flag overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// Cross-tabulates with another element. It asks elemento for its own entity-to-sales
        /// grouping and then counts, for each of that element's entities, how many distinct
        /// segments those sales touch. Example: if an entity's sales carry SegmentoIDs 4, 4 and 7,
        /// its entry is 2. The count is an int boxed as object to fit the shared dictionary type.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // Agrupamento
            var agrupados = from x in elemento.GetVendasPorEntidade(todasAsVendas)
                            select new
                            {
                                // Keys are the entities of elemento, not segments, so which
                                // entities appear depends entirely on elemento's own grouping.
                                Elemento = x.Key,
                                Segmentos = x.Value.Select(venda => venda.SegmentoID).Distinct().Count()
                            };

            // Retorno
            return agrupados.ToDictionary(x => x.Elemento, x => (object)x.Segmentos);
        }

        /// <summary>
        /// Shorthand for the date-range overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// The date range and flag go to elemento, which does the filtering; this method only
        /// counts distinct SegmentoID values per returned entity.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Agrupamento
            var agrupados = from x in elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
                            select new
                            {
                                Elemento = x.Key,
                                Segmentos = x.Value.Select(venda => venda.SegmentoID).Distinct().Count()
                            };

            // Retorno
            return agrupados.ToDictionary(x => x.Elemento, x => (object)x.Segmentos);
        }

        /// <summary>
        /// The supplied sale lists go unchanged to elemento's list-based grouping before the same
        /// distinct-segment count is taken.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Agrupamento
            var agrupados = from x in elemento.GetVendasPorEntidade(vendas, vendasProdutos)
                            select new
                            {
                                Elemento = x.Key,
                                Segmentos = x.Value.Select(venda => venda.SegmentoID).Distinct().Count()
                            };

            // Retorno
            return agrupados.ToDictionary(x => x.Elemento, x => (object)x.Segmentos);
        }

        /// <summary>
        /// Shorthand for the flag overload with todasAsVendas set to false.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Produces flat (segment, sale product) pairs instead of a dictionary, using the same
        /// joins and flag choice as GetVendasProdutosPorEntidade(bool). Nothing is grouped, so a
        /// segment repeats once per sale product. The source collections are read now, but the
        /// joins run each time the caller enumerates the result.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.Segmentos;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.Vendas;
            else vendas = _virtualDatabase.TodasVendas;

            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos;
            if (!todasAsVendas) vendasProdutos = _virtualDatabase.VendasProduto;
            else vendasProdutos = _virtualDatabase.TodasVendasProduto;

            var query2 = from a in query
                         join vendaProduto in vendasProdutos on a.venda.ID equals vendaProduto.VendaID
                         select new { a, vendaProduto };

            // Retorno
            return from x in query2
                   select ((VirtualDatabase.DataModel.Entidade)x.a.segmento, x.vendaProduto);
        }

        /// <summary>
        /// Shorthand for the date-range overload with todasAsVendas set to false.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Date variant of the flat pairs. A false flag uses the ForaPeriodo collections, the
        /// inclusive Emissao filter follows the product join, and evaluation is deferred until
        /// enumeration.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.SegmentosForaPeriodo;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.VendasForaPeriodo;
            else vendas = _virtualDatabase.TodasVendas;

            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos;
            if (!todasAsVendas) vendasProdutos = _virtualDatabase.VendasProdutoForaPeriodo;
            else vendasProdutos = _virtualDatabase.TodasVendasProduto;

            var query2 = from a in query
                         join vendaProduto in vendasProdutos on a.venda.ID equals vendaProduto.VendaID
                         where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
                         select new { a, vendaProduto };

            // Retorno
            return from x in query2
                   select ((VirtualDatabase.DataModel.Entidade)x.a.segmento, x.vendaProduto);
        }

        /// <summary>
        /// Joins the supplied sales and sale products under segments from SegmentosForaPeriodo,
        /// with no date filter and deferred evaluation.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = from segmento in _virtualDatabase.SegmentosForaPeriodo
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            var query2 = from a in query
                         join vendaProduto in vendasProdutos on a.venda.ID equals vendaProduto.VendaID
                         select new { a, vendaProduto };

            // Retorno
            return from x in query2
                   select ((VirtualDatabase.DataModel.Entidade)x.a.segmento, x.vendaProduto);
        }

        /// <summary>
        /// Shorthand for the flag overload with todasAsVendas set to false.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            return GetQueryClientes(false);
        }

        /// <summary>
        /// Returns distinct (segment, client) pairs. Grouping on an anonymous type compares segment
        /// and client member by member, so a client with five sales in one segment yields one
        /// tuple, while a client buying in two segments yields two.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.Segmentos;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.Vendas;
            else vendas = _virtualDatabase.TodasVendas;

            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes;
            if (!todasAsVendas) clientes = _virtualDatabase.Clientes;
            else clientes = _virtualDatabase.TodosClientes;

            var query2 = from a in query
                         join cliente in clientes on a.venda.ClienteID equals cliente.ID
                         select new { a, cliente };

            // Retorno
            return from x in query2
                   group x.a.venda by new { x.a.segmento, x.cliente } into g
                   select ((VirtualDatabase.DataModel.Entidade)g.Key.segmento, g.Key.cliente);
        }

        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var query = from segmento in _virtualDatabase.Segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            var query2 = from a in query
                         join cliente in _virtualDatabase.Clientes on a.venda.ClienteID equals cliente.ID
                         select new { a, cliente };

            // Retorno
            return from x in query2
                   group x.a.venda by new { x.a.segmento, x.cliente } into g
                   select ((VirtualDatabase.DataModel.Entidade)g.Key.segmento, g.Key.cliente);
        }

        /// <summary>
        /// Shorthand for the date-range overload with todasAsVendas set to false.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryClientes(dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Date variant of the distinct pairs, with the ForaPeriodo collections read when the flag
        /// is false.
        /// </summary>
        public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Condicionais
            IEnumerable<VirtualDatabase.DataModel.Segmento> segmentos;
            if (!todasAsVendas) segmentos = _virtualDatabase.SegmentosForaPeriodo;
            else segmentos = _virtualDatabase.TodosSegmentos;

            IEnumerable<Venda> vendas;
            if (!todasAsVendas) vendas = _virtualDatabase.VendasForaPeriodo;
            else vendas = _virtualDatabase.TodasVendas;

            var query = from segmento in segmentos
                        join venda in vendas on segmento.ID equals venda.SegmentoID
                        select new { segmento, venda };

            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes;
            if (!todasAsVendas) clientes = _virtualDatabase.ClientesForaPeriodo;
            else clientes = _virtualDatabase.TodosClientes;

            // The filter comes before the grouping, so a pair is produced only if the client has
            // at least one sale for that segment inside the inclusive range.
            var query2 = from a in query
                         join cliente in clientes on a.venda.ClienteID equals cliente.ID
                         where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
                         select new { a, cliente };

            // Retorno
            return from x in query2
                   group x.a.venda by new { x.a.segmento, x.cliente } into g
                   select ((VirtualDatabase.DataModel.Entidade)g.Key.segmento, g.Key.cliente);
        }


        #endregion

        #region Coluna

        /// <summary>
        /// Counts distinct segments per period over Vendas. Each sale is mapped to a Periodo by
        /// calling getPeriodo once on its Emissao, and only its SegmentoID is kept for counting.
        /// Example: with a getPeriodo that maps dates to months, two sales of segment 1 in one
        /// month and one sale of segment 2 in the next give 1 for each month. Periods without sales
        /// get no key.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // Agrupamento
            var agrupados = from x in _virtualDatabase.Vendas.GroupBy(x => getPeriodo.Invoke(x.Emissao), x => x.SegmentoID)
                            select new
                            {
                                // GroupBy and ToDictionary both rely on Periodo's default
                                // equality, so any two Periodo values that compare equal share one
                                // group and one key.
                                Periodo = x.Key,
                                Segmentos = x.Distinct().Count()
                            };

            // Retorno
            return agrupados.ToDictionary(x => x.Periodo, x => (object)x.Segmentos);
        }

        /// <summary>
        /// Reads VendasForaPeriodo, keeps sales inside the inclusive range, and only then groups by
        /// period, so periods lying wholly outside the range never appear.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Agrupamento
            var agrupados = from x in _virtualDatabase.VendasForaPeriodo.Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal).GroupBy(x => getPeriodo.Invoke(x.Emissao), x => x.SegmentoID)
                            select new
                            {
                                Periodo = x.Key,
                                Segmentos = x.Distinct().Count()
                            };

            // Retorno
            return agrupados.ToDictionary(x => x.Periodo, x => (object)x.Segmentos);
        }

        /// <summary>
        /// Works on the supplied sale list only; a null list throws from GroupBy, and an empty one
        /// returns an empty dictionary.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // Agrupamento
            var agrupados = from x in vendas.GroupBy(x => getPeriodo.Invoke(x.Emissao), x => x.SegmentoID)
                            select new
                            {
                                Periodo = x.Key,
                                Segmentos = x.Distinct().Count()
                            };

            // Retorno
            return agrupados.ToDictionary(x => x.Periodo, x => (object)x.Segmentos);
        }

        #endregion

        #region Ajudas

        /// <summary>
        /// The singular name is used only when total is exactly 1; 0 and every other value use the
        /// plural. Example: total 3 formats as "3" with the plural name in lower case.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            string nome;
            if (total == 1) nome = NomeSingular;
            else nome = NomePlural;

            // ToLower applies the casing rules of the current culture to the database description.
            return $"Houve vendas de {FormatoTotal(total)} {nome.ToLower()} no período.";
        }

        /// <summary>
        /// Compares the raw double before formatting. A total of 1.004 prints as "1.00" under N2
        /// yet takes the plural name, while exactly 1 takes the singular.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            string nome;
            if (total == 1) nome = NomeSingular;
            else nome = NomePlural;

            return $"Há vendas de {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// Per-client average follows the same exact-1 rule for choosing between the singular and
        /// plural names, with N2 formatting.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            string nome;
            if (total == 1) nome = NomeSingular;
            else nome = NomePlural;

            return $"Cada cliente compra, em média, de {FormatoMedia(total)} {nome.ToLower()}.";
        }

        #endregion
    }

    #endregion
}
