/*
 * Selects sale-item rows by combining a date window with sets of typed filters over in-memory
 * collections of sales, clients, cities and products. Each filter set is handled on its own. The
 * items whose sale falls in the window are narrowed by one inner join per filter type present in
 * the set, so Ids of the same type act as alternatives, while different types must all match. The
 * per-set results are concatenated and repeats removed, so a row is returned if it satisfies at
 * least one set. The whole pipeline is deferred and reads the fields only when the caller
 * enumerates it.
 */
using Dapper;
using Cyreren.Helpers;
using Cyreren.Services.Model;
using System.Collections.Concurrent;
using System.Data;
using System.Diagnostics.CodeAnalysis;

namespace ValraRen.VirtualDatabase.DataModel
{
    public partial class Database : IDisposable
    {
        /// <summary>
        /// Returns a lazy sequence, so no collection is read until enumeration. Changes made to
        /// _vendasProduto, _vendas, _clientes, _cidades, _produtos or the filter list before that
        /// point are seen by the query. An empty conjuntosFiltros yields an empty result, while a
        /// set holding no filters yields every item in the date range.
        /// </summary>
        public IEnumerable<VendaProduto> GetVendasProdutoFromFiltrosTodasAsVendas(List<ConjuntoFiltro> conjuntosFiltros, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Checked eagerly because the method returns a query instead of using yield, so a null
            // list fails at the call rather than at first enumeration. Null entries inside the
            // list are not checked here.
            if (conjuntosFiltros == null)
                throw new ArgumentNullException(nameof(conjuntosFiltros));

            // SelectMany turns the list of sets into a union. For example, sets {Produto 5} and
            // {Cliente 9} give the items of product 5 plus the items of client 9's sales. A row
            // meeting both sets would appear twice, and the trailing Distinct collapses those
            // copies.
            return conjuntosFiltros.SelectMany(filtros =>
            {
                // Each flag is computed once per set, so a narrowing step below is added only when
                // the set holds at least one filter of that type. A type with no filters leaves
                // the rows unrestricted on that dimension.
                var filtraPorFornDono = filtros.Any(x => x.Tipo == eTipo.FornecedorDonoItens);
                var filtraPorPnoV = filtros.Any(x => x.Tipo == eTipo.SelecionarVendaPorIDDeVenda);
                var filtrarPorCliente = filtros.Any(x => x.Tipo == eTipo.Cliente);
                var filtraPorCnpj13 = filtros.Any(x => x.Tipo == eTipo.ClienteIni13);
                var filtraPorMunicipio = filtros.Any(x => x.Tipo == eTipo.Municipio);
                var filtraPorEstado = filtros.Any(x => x.Tipo == eTipo.Estado);
                var filtraPorRegionInt = filtros.Any(x => x.Tipo == eTipo.RegionalCoringa);
                var filtraPorFilial = filtros.Any(x => x.Tipo == eTipo.Filial);
                var filtraPorGerente = filtros.Any(x => x.Tipo == eTipo.Gerente);
                var filtraPorRegiao = filtros.Any(x => x.Tipo == eTipo.Regiao);
                var filtraPorRepresentante = filtros.Any(x => x.Tipo == eTipo.Representante);
                var filtraPorSegmento = filtros.Any(x => x.Tipo == eTipo.Segmento);
                var filtraPorCanal = filtros.Any(x => x.Tipo == eTipo.Canal);
                var filtraPorProduto = filtros.Any(x => x.Tipo == eTipo.Produto);
                var filtraPorGrupo = filtros.Any(x => x.Tipo == eTipo.Grupo);
                var filtraPorSubgrupo = filtros.Any(x => x.Tipo == eTipo.Subgrupo);
                var filtraPorLinha = filtros.Any(x => x.Tipo == eTipo.Linha);
                var filtraPorMarca = filtros.Any(x => x.Tipo == eTipo.Marca);
                var filtraPorCampoDocumento1 = filtros.Any(x => x.Tipo == eTipo.CampoDocumento1);
                var filtraPorCampoDocumento2 = filtros.Any(x => x.Tipo == eTipo.CampoDocumento2);
                var filtraPorCampoDocumento3 = filtros.Any(x => x.Tipo == eTipo.CampoDocumento3);
                var filtraPorCampoDocumento4 = filtros.Any(x => x.Tipo == eTipo.CampoDocumento4);
                var filtraPorCampoDocumento5 = filtros.Any(x => x.Tipo == eTipo.CampoDocumento5);
                var filtraPorCampoItens1 = filtros.Any(x => x.Tipo == eTipo.CampoItens1);
                var filtraPorCampoItens2 = filtros.Any(x => x.Tipo == eTipo.CampoItens2);
                var filtraPorCampoItens3 = filtros.Any(x => x.Tipo == eTipo.CampoItens3);
                var filtraPorCampoItens4 = filtros.Any(x => x.Tipo == eTipo.CampoItens4);
                var filtraPorCampoItens5 = filtros.Any(x => x.Tipo == eTipo.CampoItens5);
                var filtraPorCampoVenda1 = filtros.Any(x => x.Tipo == eTipo.CampoVenda1);
                var filtraPorCampoVenda2 = filtros.Any(x => x.Tipo == eTipo.CampoVenda2);
                var filtraPorCampoVenda3 = filtros.Any(x => x.Tipo == eTipo.CampoVenda3);
                var filtraPorCampoVenda4 = filtros.Any(x => x.Tipo == eTipo.CampoVenda4);
                var filtraPorCampoVenda5 = filtros.Any(x => x.Tipo == eTipo.CampoVenda5);
                var filtraTipoOperacao = filtros.Any(x => x.Tipo == eTipo.TipoOperacao);

                // The base rows are every sale item whose sale's Emissao lies in the closed range
                // dataInicial..dataFinal. Items with no matching sale in _vendas are dropped here,
                // and if dataInicial is after dataFinal nothing survives.
                var vendasProduto = _vendasProduto
                    .Join(_vendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new { vendaProduto, venda })
                    .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                    .Select(a => a.vendaProduto);

                // Matches the filter Ids against the item row's own ID.
                if (filtraPorFornDono)
                    vendasProduto = vendasProduto.Join(filtros.Where(t => t.Tipo == eTipo.FornecedorDonoItens), q => (int?)q.ID, filtro => filtro.Id, (q, filtro) => q);

                // Keeps every item of the listed sale IDs. Like each step below, this is an inner
                // join, so two filters carrying the same Id would duplicate rows until Distinct
                // runs.
                if (filtraPorPnoV)
                    vendasProduto = vendasProduto.Join(filtros.Where(x => x.Tipo == eTipo.SelecionarVendaPorIDDeVenda), q => (int?)q.VendaID, filtro => filtro.Id, (q, filtro) => q);

                // Client filters need the sale to reach ClienteID, so the item is joined back to
                // _vendas. The anonymous pair is then projected back to the item, so later steps
                // keep working on the same element type.
                if (filtrarPorCliente)
                    vendasProduto = vendasProduto
                        .Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Cliente), a => (int?)a.venda.ClienteID, filtro => filtro.Id, (a, filtro) => a.q);

                // Widens a client filter to every client sharing its CnpjInicio. For example, if
                // filter Id 7 points at a client whose CnpjInicio is shared by clients 7, 8 and
                // 12, the sales of all three clients are kept.
                if (filtraPorCnpj13)
                {
                    // This is materialized to an array, so the Contains on the next line checks a
                    // fixed list. The array is built when the set's lambda runs during
                    // enumeration. A filter Id with no matching client contributes no value.
                    var cnpjs = _clientes.Join(filtros.Where(x => x.Tipo == eTipo.ClienteIni13), cliente => (int?)cliente.ID, filtro => filtro.Id, (cliente, filtro) => cliente.CnpjInicio).ToArray();
                    // The client IDs are left lazy and consumed by the join below, which builds
                    // its lookup from them once per enumeration.
                    var clientesCnpjIni13 = _clientes.Where(cliente => cnpjs.Contains(cliente.CnpjInicio)).Select(cliente => cliente.ID);

                    // Keeps items whose sale's client is one of the expanded IDs. A sale that has
                    // no entry in _vendas also drops its items here.
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(clientesCnpjIni13, a => a.venda.ClienteID, clienteID => clienteID, (a, clienteID) => a.q);
                }

                // The municipality is a client attribute, so the chain goes item → sale → client
                // and matches CidadeID. A sale whose client is missing from _clientes is dropped.
                if (filtraPorMunicipio)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(_clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Municipio), a => (int?)a.cliente.CidadeID, filtro => filtro.Id, (a, filtro) => a.a.q);

                // The state is one level further, item → sale → client → city, matching the city's
                // EstadoID. The nested anonymous types are unwrapped with a.a.a.q to return the
                // item. A client whose city is absent from _cidades drops out.
                if (filtraPorEstado)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(_clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                        .Join(_cidades, a => a.cliente.CidadeID, cidade => cidade.ID, (a, cidade) => new { a, cidade })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Estado), a => (int?)a.cidade.EstadoID, filtro => filtro.Id, (a, filtro) => a.a.a.q);

                // RegionalCoringa filters are matched against the sale's CoringaID.
                if (filtraPorRegionInt)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(x => x.Tipo == eTipo.RegionalCoringa), a => (int?)a.venda.CoringaID, filtro => filtro.Id, (a, filtro) => a.q);

                // Filial, Gerente, Regiao, Representante, Segmento and Canal each follow the same
                // pattern: join to the sale and match one of its ID columns. Every active type
                // re-joins _vendas, so each one builds another lookup over all sales during
                // enumeration.
                if (filtraPorFilial)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Filial), a => (int?)a.venda.FilialID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorGerente)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Gerente), a => (int?)a.venda.GerenteID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorRegiao)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Regiao), a => (int?)a.venda.RegiaoID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorRepresentante)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Representante), a => (int?)a.venda.RepresentanteID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorSegmento)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Segmento), a => (int?)a.venda.SegmentoID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCanal)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda }).
                    Join(filtros.Where(x => x.Tipo == eTipo.Canal), a => (int?)a.venda.CanalID, filtro => filtro.Id, (a, filtro) => a.q);

                // Product filters match the item's ProdutoID directly, so no join to another
                // collection is needed.
                if (filtraPorProduto)
                    vendasProduto = vendasProduto.Join(filtros.Where(x => x.Tipo == eTipo.Produto), q => (int?)q.ProdutoID, filtro => filtro.Id, (q, filtro) => q);

                // Grupo, Subgrupo, Linha and Marca are product attributes. The item is joined to
                // _produtos on ProdutoID and that product's column is matched. Items whose product
                // is missing from _produtos are dropped.
                if (filtraPorGrupo)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Grupo), a => (int?)a.produto.GrupoID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorSubgrupo)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Subgrupo), a => (int?)a.produto.SubgrupoID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorLinha)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Linha), a => (int?)a.produto.LinhaID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorMarca)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(x => x.Tipo == eTipo.Marca), a => (int?)a.produto.MarcaID, filtro => filtro.Id, (a, filtro) => a.q);

                // The CampoDocumento filters read Campo1ID..Campo5ID from the client of the sale,
                // not from the sale itself, so they go item → sale → client.
                if (filtraPorCampoDocumento1)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(_clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                        .Join(filtros.Where(x => x.Tipo == eTipo.CampoDocumento1), a => (int?)a.cliente.Campo1ID, filtro => filtro.Id, (a, filtro) => a.a.q);

                if (filtraPorCampoDocumento2)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(_clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                        .Join(filtros.Where(x => x.Tipo == eTipo.CampoDocumento2), a => (int?)a.cliente.Campo2ID, filtro => filtro.Id, (a, filtro) => a.a.q);

                if (filtraPorCampoDocumento3)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(_clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                        .Join(filtros.Where(x => x.Tipo == eTipo.CampoDocumento3), a => (int?)a.cliente.Campo3ID, filtro => filtro.Id, (a, filtro) => a.a.q);

                if (filtraPorCampoDocumento4)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(_clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                        .Join(filtros.Where(x => x.Tipo == eTipo.CampoDocumento4), a => (int?)a.cliente.Campo4ID, filtro => filtro.Id, (a, filtro) => a.a.q);

                if (filtraPorCampoDocumento5)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(_clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                        .Join(filtros.Where(x => x.Tipo == eTipo.CampoDocumento5), a => (int?)a.cliente.Campo5ID, filtro => filtro.Id, (a, filtro) => a.a.q);

                // The CampoItens filters read Campo1ID..Campo5ID from the item's product.
                if (filtraPorCampoItens1)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoItens1), a => (int?)a.produto.Campo1ID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCampoItens2)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoItens2), a => (int?)a.produto.Campo2ID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCampoItens3)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoItens3), a => (int?)a.produto.Campo3ID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCampoItens4)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoItens4), a => (int?)a.produto.Campo4ID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCampoItens5)
                    vendasProduto = vendasProduto.Join(_produtos, q => q.ProdutoID, produto => produto.ID, (q, produto) => new { q, produto })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoItens5), a => (int?)a.produto.Campo5ID, filtro => filtro.Id, (a, filtro) => a.q);

                // The CampoVenda filters read Campo1ID..Campo5ID from the sale itself.
                if (filtraPorCampoVenda1)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoVenda1), a => (int?)a.venda.Campo1ID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCampoVenda2)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoVenda2), a => (int?)a.venda.Campo2ID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCampoVenda3)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoVenda3), a => (int?)a.venda.Campo3ID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCampoVenda4)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoVenda4), a => (int?)a.venda.Campo4ID, filtro => filtro.Id, (a, filtro) => a.q);

                if (filtraPorCampoVenda5)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(f => f.Tipo == eTipo.CampoVenda5), a => (int?)a.venda.Campo5ID, filtro => filtro.Id, (a, filtro) => a.q);

                // The operation type is taken from the sale's TipoOperacaoID.
                if (filtraTipoOperacao)
                    vendasProduto = vendasProduto.Join(_vendas, q => q.VendaID, venda => venda.ID, (q, venda) => new { q, venda })
                        .Join(filtros.Where(x => x.Tipo == eTipo.TipoOperacao), a => (int?)a.venda.TipoOperacaoID, filtro => filtro.Id, (a, filtro) => a.q);

                // AND across types comes from chaining the joins. Because every step is an inner
                // join, the order of the steps does not change which rows pass, only how many
                // copies appear. The Distinct that follows removes those copies using
                // VendaProduto's equality.
                return vendasProduto;
            }).Distinct();
        }
    }
}
