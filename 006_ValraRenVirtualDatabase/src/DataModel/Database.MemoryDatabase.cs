/*
 * Narrows the in-memory sales item lines to those matching a caller's filter list by chaining LINQ
 * inner joins. A local predicate first records which filter kinds occur. Each kind present then
 * appends one join chain that walks from the line to its sale, client, city or product, matches
 * one key against the ids of that kind's filters, and projects back to the bare line. Apart from
 * the presence checks and the CNPJ lookup, nothing is read when the method is called. Every other
 * join runs at enumeration, over _vendasProduto, _vendas, _clientes, _cidades and _produtos as
 * they stand at that moment.
 */
using Dapper;
using Cyreren.Services.Model;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;

namespace ValraRen.VirtualDatabase.DataModel
{
    public partial class Database
    {
        /// <summary>
        /// Returns the sales item lines that pass every kind of criterion present in filtros.
        /// Different kinds combine as AND, and several values of the same kind combine as OR. For
        /// example, Filial 1, Filial 2 and Gerente 5 keep lines from branch 1 or 2 whose manager is
        /// 5. It starts from every loaded line, so the global filters and the selected period are
        /// left aside. With an empty list, no branch runs and every line is returned unfiltered. The result is a deferred LINQ query, so it runs only when the caller
        /// enumerates it.
        /// </summary>
        public IEnumerable<VendaProduto> GetVendasProdutoFromFiltros(List<Filtro> filtros)
        {
            // The null check must come first, because the presence flags below scan filtros
            // straight away and the local PossuiFiltro reads it through its closure.
            if (filtros == null)
                throw new ArgumentNullException(nameof(filtros));

            // Cache dos filtros para evitar loops repetidos
            var possuiNumeroNotaFiltro = PossuiFiltro(eTipo.NumeroNota);
            // Each flag is one full scan of filtros at call time, but the Where clauses inside the
            // joins read filtros again only at enumeration. The list should therefore stay
            // unchanged until the result has been enumerated: a kind added later would get no
            // join, and removing every filter of a kind that was present would make that join drop
            // every line.
            var possuiNumeroNotaItemFiltro = PossuiFiltro(eTipo.NumeroNotaItem);
            var possuiClienteFiltro = PossuiFiltro(eTipo.Cliente);
            var possuiCnpjAberturaFiltro = PossuiFiltro(eTipo.CnpjAbertura);
            var possuiRegiaoMicroFiltro = PossuiFiltro(eTipo.RegiaoMicro);
            var possuiRegiaoMicroEstadoFiltro = PossuiFiltro(eTipo.RegiaoMicroEstado);
            var possuiFilialFiltro = PossuiFiltro(eTipo.Filial);
            var possuiGerenteFiltro = PossuiFiltro(eTipo.Gerente);
            var possuiRegiaoFiltro = PossuiFiltro(eTipo.Regiao);
            var possuiRepresentanteFiltro = PossuiFiltro(eTipo.Representante);
            var possuiSegmentoFiltro = PossuiFiltro(eTipo.Segmento);
            var possuiCanalFiltro = PossuiFiltro(eTipo.Canal);
            var possuiReferenciaFiltro = PossuiFiltro(eTipo.Referencia);
            var possuiGrupoProdutoFiltro = PossuiFiltro(eTipo.GrupoProduto);
            var possuiSubgrupoProdutoFiltro = PossuiFiltro(eTipo.SubgrupoProduto);
            var possuiLinhaProdutoFiltro = PossuiFiltro(eTipo.LinhaProduto);
            var possuiMarcaProdutoFiltro = PossuiFiltro(eTipo.MarcaProduto);
            var possuiClienteCampo1Filtro = PossuiFiltro(eTipo.ClienteCampo1);
            var possuiClienteCampo2Filtro = PossuiFiltro(eTipo.ClienteCampo2);
            var possuiClienteCampo3Filtro = PossuiFiltro(eTipo.ClienteCampo3);
            var possuiClienteCampo4Filtro = PossuiFiltro(eTipo.ClienteCampo4);
            var possuiClienteCampo5Filtro = PossuiFiltro(eTipo.ClienteCampo5);
            var possuiProdutoCampo1Filtro = PossuiFiltro(eTipo.ProdutoCampo1);
            var possuiProdutoCampo2Filtro = PossuiFiltro(eTipo.ProdutoCampo2);
            var possuiProdutoCampo3Filtro = PossuiFiltro(eTipo.ProdutoCampo3);
            var possuiProdutoCampo4Filtro = PossuiFiltro(eTipo.ProdutoCampo4);
            var possuiProdutoCampo5Filtro = PossuiFiltro(eTipo.ProdutoCampo5);
            var possuiVendaCampo1Filtro = PossuiFiltro(eTipo.VendaCampo1);
            var possuiVendaCampo2Filtro = PossuiFiltro(eTipo.VendaCampo2);
            var possuiVendaCampo3Filtro = PossuiFiltro(eTipo.VendaCampo3);
            var possuiVendaCampo4Filtro = PossuiFiltro(eTipo.VendaCampo4);
            var possuiVendaCampo5Filtro = PossuiFiltro(eTipo.VendaCampo5);
            var possuiCoringaFiltro = PossuiFiltro(eTipo.Coringa);
            var possuiTipoOperacaoFiltro = PossuiFiltro(eTipo.TipoOperacao);

            // AsEnumerable types the chain as IEnumerable<VendaProduto>, so every Join below is
            // LINQ to Objects and each block can reassign query with a plain Join result.
            var query = _vendasProduto.AsEnumerable();

            // Item-number filters carry the line's own ID. Join keeps a line once per matching
            // filter, so a filter id listed twice yields that line twice, and the same holds for
            // every block below.
            if (possuiNumeroNotaItemFiltro)
            {
                query = query.Join(
                    filtros.Where(t => t.Tipo == eTipo.NumeroNotaItem),
                    q => q.ID,
                    filtro => filtro.Id,
                    (q, filtro) => q
                );
            }
            
            // Note-number filters are matched against the line's VendaID, so choosing one sale id
            // keeps all of that sale's lines.
            if (possuiNumeroNotaFiltro)
            {
                query = query.Join(
                    filtros.Where(x => x.Tipo == eTipo.NumeroNota),
                    q => q.VendaID,
                    filtro => filtro.Id,
                    (q, filtro) => q
                );
            }

            // Sale-level criteria first pair each line with its sale by VendaID and then match one
            // column of that sale. A line whose VendaID has no entry in _vendas is dropped here,
            // even if it would pass everything else.
            if (possuiClienteFiltro)
            {
                // The anonymous pair carries the line through the second join so the final
                // selector can hand back a.q alone. For example, filters Cliente 3 and Cliente 4
                // keep lines whose sale has ClienteID 3 or 4.
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.Cliente),
                    a => a.venda.ClienteID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // CnpjAbertura filter ids are client IDs, not CNPJ values. The block widens each
            // chosen client to every client that shares its CnpjInicio.
            if (possuiCnpjAberturaFiltro)
            {
                // ToArray runs this join at call time, unlike the other blocks. Example: a filter
                // with Id 7 whose client has CnpjInicio X gives cnpjs holding just X.
                var cnpjs = _clientes.Join(
                                        filtros.Where(x => x.Tipo == eTipo.CnpjAbertura),
                                        cliente => cliente.ID,           // chave do Cliente
                                        filtro => filtro.Id,             // chave do filtro
                                        (cliente, filtro) => cliente.CnpjInicio
                                    )
                                        .ToArray();  // Materializa como array
            
                // Continuing the example, if clients 7, 12 and 15 all have CnpjInicio X,
                // clienteIDs yields 7, 12 and 15. Contains is only a yes/no test, so a CNPJ
                // collected twice does not repeat clients. This sequence stays deferred and scans
                // cnpjs linearly for each client.
                var clienteIDs = _clientes.Where(cliente => cnpjs.Contains(cliente.CnpjInicio))
                                                                            .Select(cliente => cliente.ID);

                // Lines then survive when their sale's ClienteID is among those ids, so sales to
                // clients 12 and 15 pass even though only client 7 was chosen.
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    clienteIDs,
                    a => a.venda.ClienteID,
                    clienteID => clienteID,
                    (a, clienteID) => a.q
                );
            }

            // RegiaoMicro ids are compared with the client's CidadeID, so this kind selects by the
            // city of the sale's client, reached through the line, the sale and the client.
            if (possuiRegiaoMicroFiltro)
            {
                // With three hops, a sale whose client is missing from _clientes drops out. The
                // nested pair keeps the line reachable as a.a.q at the end.
                query = query.Join(
                        _vendas,
                        q => q.VendaID,
                        venda => venda.ID,
                        (q, venda) => new { q, venda })
                    .Join(
                        _clientes,
                        a => a.venda.ClienteID,
                        cliente => cliente.ID,
                        (a, cliente) => new { a, cliente })
                    .Join(
                        filtros.Where(x => x.Tipo == eTipo.RegiaoMicro),
                        a => a.cliente.CidadeID,
                        filtro => filtro.Id,
                        (a, filtro) => a.a.q
                    );
            }

            // RegiaoMicroEstado goes one hop further, through _cidades, and matches the city's
            // EstadoID. A client whose CidadeID has no city entry loses all its lines.
            if (possuiRegiaoMicroEstadoFiltro)
            {
                // Each join wraps the previous anonymous object, so the final selector must unwrap
                // three levels, a.a.a.q, to return the line.
                query = query.Join(
                        _vendas,
                        q => q.VendaID,
                        venda => venda.ID,
                        (q, venda) => new { q, venda })
                    .Join(
                        _clientes,
                        a => a.venda.ClienteID,
                        cliente => cliente.ID,
                        (a, cliente) => new { a, cliente })
                    .Join(
                        _cidades,
                        a => a.cliente.CidadeID,
                        cidade => cidade.ID,
                        (a, cidade) => new { a, cidade })
                    .Join(
                        filtros.Where(x => x.Tipo == eTipo.RegiaoMicroEstado),
                        a => a.cidade.EstadoID,
                        filtro => filtro.Id,
                        (a, filtro) => a.a.a.q
                    );
            }

            // Coringa ids are matched against the sale's CoringaID.
            if (possuiCoringaFiltro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.Coringa),
                    a => a.venda.CoringaID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Every sale-level block joins _vendas anew instead of reusing an earlier pairing, so
            // each kind present builds its own lookup over _vendas when the query is enumerated.
            // Each block tests a line independently of the others, and Join keeps the outer order,
            // so the order of the blocks changes neither which lines come out nor their sequence.
            if (possuiFilialFiltro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.Filial),
                    a => a.venda.FilialID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Gerente ids are matched against the sale's GerenteID.
            if (possuiGerenteFiltro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.Gerente),
                    a => a.venda.GerenteID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Regiao ids are matched against the sale's own RegiaoID, unlike RegiaoMicro, which
            // goes through the client's city.
            if (possuiRegiaoFiltro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.Regiao),
                    a => a.venda.RegiaoID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Representante ids are matched against the sale's RepresentanteID.
            if (possuiRepresentanteFiltro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.Representante),
                    a => a.venda.RepresentanteID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Segmento ids are compared with the sale's SegmentoID, not with a client or product
            // field.
            if (possuiSegmentoFiltro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.Segmento),
                    a => a.venda.SegmentoID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Canal ids are matched against the sale's CanalID.
            if (possuiCanalFiltro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.Canal),
                    a => a.venda.CanalID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Referencia ids are product IDs, matched directly against the line's ProdutoID. No
            // trip through _produtos is needed, so a line whose product is missing from _produtos
            // can still pass this block.
            if (possuiReferenciaFiltro)
            {
                query = query.Join(
                    filtros.Where(x => x.Tipo == eTipo.Referencia),
                    q => q.ProdutoID,
                    filtro => filtro.Id,
                    (q, filtro) => q
                );
            }

            // Product-level criteria first join the line to _produtos by ProdutoID, and a line
            // whose product is absent there is dropped. Group ids are matched against the
            // product's GrupoID.
            if (possuiGrupoProdutoFiltro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.GrupoProduto),
                    a => a.produto.GrupoID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Subgroup ids are matched against the product's SubgrupoID, independently of the
            // group block, so a subgroup filter needs no matching group filter.
            if (possuiSubgrupoProdutoFiltro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.SubgrupoProduto),
                    a => a.produto.SubgrupoID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Line ids are matched against the product's LinhaID.
            if (possuiLinhaProdutoFiltro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.LinhaProduto),
                    a => a.produto.LinhaID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Brand ids are matched against the product's MarcaID.
            if (possuiMarcaProdutoFiltro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.MarcaProduto),
                    a => a.produto.MarcaID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Client custom fields 1 to 5 follow the same three-hop path as RegiaoMicro, and each
            // kind reads its own CampoN ID on the client. For example, ClienteCampo1 ids 2 and 9
            // keep lines whose sale's client has Campo1ID 2 or 9.
            if (possuiClienteCampo1Filtro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    _clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.ClienteCampo1),
                    a => a.cliente.Campo1ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.a.q
                );
            }

            // Same path as above, compared with the client's Campo2ID.
            if (possuiClienteCampo2Filtro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    _clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.ClienteCampo2),
                    a => a.cliente.Campo2ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.a.q
                );
            }

            // Same path, compared with the client's Campo3ID.
            if (possuiClienteCampo3Filtro)
            {
                query = query.Join(
                            _vendas,
                            q => q.VendaID,
                            venda => venda.ID,
                            (q, venda) => new { q, venda })
                        .Join(
                            _clientes,
                            a => a.venda.ClienteID,
                            cliente => cliente.ID,
                            (a, cliente) => new { a, cliente })
                        .Join(
                            filtros.Where(x => x.Tipo == eTipo.ClienteCampo3),
                            a => a.cliente.Campo3ID,
                            filtro => filtro.Id,
                            (a, filtro) => a.a.q
                        );
            }

            // Same path, compared with the client's Campo4ID.
            if (possuiClienteCampo4Filtro)
            {
                query = query.Join(
                        _vendas,
                        q => q.VendaID,
                        venda => venda.ID,
                        (q, venda) => new { q, venda })
                    .Join(
                        _clientes,
                        a => a.venda.ClienteID,
                        cliente => cliente.ID,
                        (a, cliente) => new { a, cliente })
                    .Join(
                        filtros.Where(x => x.Tipo == eTipo.ClienteCampo4),
                        a => a.cliente.Campo4ID,
                        filtro => filtro.Id,
                        (a, filtro) => a.a.q
                    );
            }

            // Same path, compared with the client's Campo5ID.
            if (possuiClienteCampo5Filtro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    _clientes,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new { a, cliente })
                .Join(
                    filtros.Where(x => x.Tipo == eTipo.ClienteCampo5),
                    a => a.cliente.Campo5ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.a.q
                );
            }

            // Product custom fields use the same _produtos join as the group blocks. ProdutoCampo1
            // and ClienteCampo1 are separate kinds that read different tables, so an id in one
            // never matches the other.
            if (possuiProdutoCampo1Filtro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.ProdutoCampo1),
                    a => a.produto.Campo1ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Compared with the product's Campo2ID.
            if (possuiProdutoCampo2Filtro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.ProdutoCampo2),
                    a => a.produto.Campo2ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Compared with the product's Campo3ID.
            if (possuiProdutoCampo3Filtro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.ProdutoCampo3),
                    a => a.produto.Campo3ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Compared with the product's Campo4ID.
            if (possuiProdutoCampo4Filtro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.ProdutoCampo4),
                    a => a.produto.Campo4ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Compared with the product's Campo5ID.
            if (possuiProdutoCampo5Filtro)
            {
                query = query.Join(
                    _produtos,
                    q => q.ProdutoID,
                    produto => produto.ID,
                    (q, produto) => new { q, produto })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.ProdutoCampo5),
                    a => a.produto.Campo5ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Sale custom fields need only the sale hop, and each kind compares with the sale's
            // matching CampoN ID.
            if (possuiVendaCampo1Filtro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.VendaCampo1),
                    a => a.venda.Campo1ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Compared with the sale's Campo2ID.
            if (possuiVendaCampo2Filtro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.VendaCampo2),
                    a => a.venda.Campo2ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Compared with the sale's Campo3ID.
            if (possuiVendaCampo3Filtro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.VendaCampo3),
                    a => a.venda.Campo3ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Compared with the sale's Campo4ID.
            if (possuiVendaCampo4Filtro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.VendaCampo4),
                    a => a.venda.Campo4ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // Compared with the sale's Campo5ID.
            if (possuiVendaCampo5Filtro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.VendaCampo5),
                    a => a.venda.Campo5ID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // TipoOperacao ids are matched against the sale's TipoOperacaoID.
            if (possuiTipoOperacaoFiltro)
            {
                query = query.Join(
                    _vendas,
                    q => q.VendaID,
                    venda => venda.ID,
                    (q, venda) => new { q, venda })
                .Join(
                    filtros.Where(f => f.Tipo == eTipo.TipoOperacao),
                    a => a.venda.TipoOperacaoID,
                    filtro => filtro.Id,
                    (a, filtro) => a.q
                );
            }

            // A local function may be declared after its first use. It reads filtros through the
            // closure, and Any stops at the first filter of the requested kind.
            bool PossuiFiltro(eTipo tipo) =>
                filtros.Any(f => f.Tipo == tipo);

            // Apart from the CNPJ array, nothing has been joined yet. Each enumeration of the
            // result reruns every join against the current collections, so a caller that counts
            // and then iterates does the work twice and may see different lines if the collections
            // change in between.
            return query;
        }
    }
}
