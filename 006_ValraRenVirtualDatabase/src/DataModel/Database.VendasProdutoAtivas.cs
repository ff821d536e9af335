/*
 * Builds, for a requested period, a lazily evaluated sequence of the sale-item records held by the
 * partial Database class, keeping only the rows that pass every active filter in _filtros. It
 * first narrows by issue date through the sales list when the period is tighter than
 * PeriodoPermitido. It then wraps the query once per filter type that is present, joining to
 * sales, customers, cities or products to reach the field being compared. Entries of different
 * types combine as AND and entries of one type as OR, and nothing runs until the caller enumerates
 * the result.
 */
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using System.Data.Common;

namespace ValraRen.VirtualDatabase.DataModel;

public partial class Database : IDisposable
{
  /// <summary>
  /// Returns a deferred query. The flags are fixed when the method is called, but filter entries
  /// referenced inside the query lambdas are read when the result is enumerated. Each block pairs a
  /// row with every matching entry rather than testing membership, so a row that matches two
  /// entries of the same type with equal Id comes out twice.
  /// </summary>
  private IEnumerable<VendaProduto> GetVendasProdutoAtivas(Periodo periodo)
  {
    // The filter list must be set before calling, even when it holds no entries; a null list is
    // rejected before any query is built.
    if (_filtros == null)
      throw new ArgumentException("Filtros obrigatórios", nameof(_filtros));

    // One flag per filter type decides whether the matching block below wraps the query; a type
    // whose flag is false adds no condition at all, so it never excludes rows.
    bool filtroCNPJ = PossuiFiltro(eTipo.CNPJ);
    bool filtroCNPJClienteFaturamento = PossuiFiltro(eTipo.CNPJClienteFaturamento);
    bool filtroCliente = PossuiFiltro(eTipo.Cliente);
    bool filtroCNPJCliente = PossuiFiltro(eTipo.CNPJCliente);
    bool filtroCidade = PossuiFiltro(eTipo.Cidade);
    bool filtroEstado = PossuiFiltro(eTipo.Estado);
    bool filtroCoringa = PossuiFiltro(eTipo.Coringa);
    bool filtroFilial = PossuiFiltro(eTipo.Filial);
    bool filtroGerente = PossuiFiltro(eTipo.Gerente);
    bool filtroRegiao = PossuiFiltro(eTipo.Regiao);
    bool filtroRepresentante = PossuiFiltro(eTipo.Representante);
    bool filtroSegmento = PossuiFiltro(eTipo.Segmento);
    bool filtroCanal = PossuiFiltro(eTipo.Canal);
    bool filtroProduto = PossuiFiltro(eTipo.Produto);
    bool filtroGrupo = PossuiFiltro(eTipo.Grupo);
    bool filtroSubGrupo = PossuiFiltro(eTipo.Subgrupo);
    bool filtroLinha = PossuiFiltro(eTipo.Linha);
    bool filtroMarca = PossuiFiltro(eTipo.Marca);
    bool filtroCampo1Cliente = PossuiFiltro(eTipo.Campo1Cliente);
    bool filtroCampo2Cliente = PossuiFiltro(eTipo.Campo2Cliente);
    bool filtroCampo3Cliente = PossuiFiltro(eTipo.Campo3Cliente);
    bool filtroCampo4Cliente = PossuiFiltro(eTipo.Campo4Cliente);
    bool filtroCampo5Cliente = PossuiFiltro(eTipo.Campo5Cliente);
    bool filtroCampo1Produto = PossuiFiltro(eTipo.Campo1Produto);
    bool filtroCampo2Produto = PossuiFiltro(eTipo.Campo2Produto);
    bool filtroCampo3Produto = PossuiFiltro(eTipo.Campo3Produto);
    bool filtroCampo4Produto = PossuiFiltro(eTipo.Campo4Produto);
    bool filtroCampo5Produto = PossuiFiltro(eTipo.Campo5Produto);
    bool filtroCampo1Venda = PossuiFiltro(eTipo.Campo1Venda);
    bool filtroCampo2Venda = PossuiFiltro(eTipo.Campo2Venda);
    bool filtroCampo3Venda = PossuiFiltro(eTipo.Campo3Venda);
    bool filtroCampo4Venda = PossuiFiltro(eTipo.Campo4Venda);
    bool filtroCampo5Venda = PossuiFiltro(eTipo.Campo5Venda);
    bool filtroTipoOperacao = PossuiFiltro(eTipo.TipoOperacao);

    // Every sale-item row is the starting point. Each block below replaces q with a narrower query
    // built on the previous one, so the conditions accumulate as AND.
    IEnumerable<VendaProduto> q = _vendasProduto.AsEnumerable();

    // The date join is skipped when the requested period equals or contains the allowed one.
    // Example: allowed days 1–365 and requested days 60–365 make Inicial later, so only rows whose
    // sale was issued from day 60 to day 365 inclusive remain; requesting days 1–365 leaves q
    // untouched. As an inner join, it also drops rows whose VendaID has no sale in _vendas.
    if (periodo.Inicial > PeriodoPermitido.Inicial || periodo.Final < PeriodoPermitido.Final)
      q = from qv in q
          join venda in _vendas.Where(x => x.Emissao >= periodo.Inicial && x.Emissao <= periodo.Final) on qv.VendaID equals venda.ID
          select qv;

    // filtros de nível de VendaProduto

    if (filtroCNPJClienteFaturamento)
      q = from qv in q from t in _filtros where t.Tipo == eTipo.CNPJClienteFaturamento && qv.ID == t.Id select qv;

    // CNPJ entries are compared with the row's VendaID, while the CNPJClienteFaturamento block
    // above compares its entries with the row's own ID; either way a row stays when any entry of
    // that type has an equal Id.
    if (filtroCNPJ)
      q = from qv in q from t in _filtros where t.Tipo == eTipo.CNPJ && qv.VendaID == t.Id select qv;

    // The row is joined to its sale through VendaID, and it passes when any Cliente entry equals
    // that sale's ClienteID.
    if (filtroCliente)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Cliente)
      where qv_venda_filtro.Id == qv_venda.venda.ClienteID
      select qv_venda.qv;

    // Selecting a customer here selects every customer that shares its CnpjInicio. Example: an
    // entry for customer 10 whose CnpjInicio is shared by customers 11 and 12 keeps rows sold to
    // 10, 11 or 12.
    if (filtroCNPJCliente)
    {
      // ToArray runs at build time, so these CnpjInicio values come from the customers and entries
      // present when the method is called, unlike the other blocks.
      var cnpjs = (from cli in _clientes from filtro in _filtros where filtro.Tipo == eTipo.CNPJCliente && cli.ID == filtro.Id select cli.CnpjInicio).ToArray();
      // This stays lazy, so the customer IDs are recomputed from _clientes on each enumeration and
      // tested against the array.
      var ids_clientes = from cli in _clientes where cnpjs.Contains(cli.CnpjInicio) select cli.ID;
      // Both are inner joins, so rows whose sale is missing or whose customer is outside the set
      // are dropped.
      q =
          from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
          join clienteID in ids_clientes on qv_venda.venda.ClienteID equals clienteID
          select qv_venda.qv;
    }

    // City comes from the sale's customer, so two joins are needed; a row whose customer is absent
    // from _clientes fails this filter.
    if (filtroCidade)
      q = from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
          join cliente in _clientes on qv_venda.venda.ClienteID equals cliente.ID
          from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Cidade)
          where qv_venda_filtro.Id == cliente.CidadeID
          select qv_venda.qv;

    // State is reached through sale, customer and city in turn; a row is kept only when every link
    // exists and the city's EstadoID equals some Estado entry.
    if (filtroEstado)
      q =
        from qv_venda_cli_cidade in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda }).Join(_clientes, qv_venda => qv_venda.venda.ClienteID, cliente => cliente.ID, (qv_venda, cliente) => new { qv_venda, cliente }).Join(_cidades, qv_venda_cli => qv_venda_cli.cliente.CidadeID, cidade => cidade.ID, (qv_venda_cli, cidade) => new { qv_venda_cli, cidade })
        from qv_venda_cli_cidade_filtro in _filtros.Where(x => x.Tipo == eTipo.Estado)
        where qv_venda_cli_cidade_filtro.Id == qv_venda_cli_cidade.cidade.EstadoID
        select qv_venda_cli_cidade.qv_venda_cli.qv_venda.qv;

    // This and the next six blocks share one shape: join the row to its sale and keep it when one
    // field of the sale equals the Id of any entry of that type.
    if (filtroCoringa)
      q = from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
          from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Coringa)
          where qv_venda_filtro.Id == qv_venda.venda.CoringaID
          select qv_venda.qv;

    if (filtroFilial)
      q =
        from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
        from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Filial)
        where qv_venda_filtro.Id == qv_venda.venda.FilialID
        select qv_venda.qv;

    if (filtroGerente)
      q =
        from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
        from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Gerente)
        where qv_venda_filtro.Id == qv_venda.venda.GerenteID
        select qv_venda.qv;

    if (filtroRegiao)
      q =
        from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
        from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Regiao)
        where qv_venda_filtro.Id == qv_venda.venda.RegiaoID
        select qv_venda.qv;

    // Example of the AND across types: with Filial entries 1 and 2 and Representante entry 7, a
    // row whose sale has FilialID 2 and RepresentanteID 7 passes, while FilialID 3 fails.
    if (filtroRepresentante)
      q =
          from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
          from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Representante)
          where qv_venda_filtro.Id == qv_venda.venda.RepresentanteID
          select qv_venda.qv;

    if (filtroSegmento)
      q =
          from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
          from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Segmento)
          where qv_venda_filtro.Id == qv_venda.venda.SegmentoID
          select qv_venda.qv;

    if (filtroCanal)
      q =
          from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
          from qv_venda_filtro in _filtros.Where(x => x.Tipo == eTipo.Canal)
          where qv_venda_filtro.Id == qv_venda.venda.CanalID
          select qv_venda.qv;

    // Product entries need no join because ProdutoID is on the row itself.
    if (filtroProduto)
      q =
          from qv in q
          from qv_produto_filtro in _filtros.Where(x => x.Tipo == eTipo.Produto)
          where qv_produto_filtro.Id == qv.ProdutoID
          select qv;

    // The product-level blocks join _produtos, so they also drop rows whose product is missing
    // there. Setting Grupo and Marca entries together requires both to match.
    if (filtroGrupo)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(x => x.Tipo == eTipo.Grupo)
      where qv_produto_filtro.Id == qv_produto.produto.GrupoID
      select qv_produto.qv;

    if (filtroSubGrupo)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(x => x.Tipo == eTipo.Subgrupo)
      where qv_produto_filtro.Id == qv_produto.produto.SubgrupoID
      select qv_produto.qv;

    if (filtroLinha)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(x => x.Tipo == eTipo.Linha)
      where qv_produto_filtro.Id == qv_produto.produto.LinhaID
      select qv_produto.qv;

    if (filtroMarca)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(x => x.Tipo == eTipo.Marca)
      where qv_produto_filtro.Id == qv_produto.produto.MarcaID
      select qv_produto.qv;


    // The five custom customer fields follow the sale-then-customer route. They pick entries with
    // a where clause over the whole filter list, which selects the same entries as the Where used
    // elsewhere.
    if (filtroCampo1Cliente)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      join cliente in _clientes on qv_venda.venda.ClienteID equals cliente.ID
      from qv_venda_filtro in _filtros
      where qv_venda_filtro.Tipo == eTipo.Campo1Cliente
      where qv_venda_filtro.Id == cliente.Campo1ID
      select qv_venda.qv;

    if (filtroCampo2Cliente)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      join cliente in _clientes on qv_venda.venda.ClienteID equals cliente.ID
      from qv_venda_filtro in _filtros
      where qv_venda_filtro.Tipo == eTipo.Campo2Cliente
      where qv_venda_filtro.Id == cliente.Campo2ID
      select qv_venda.qv;

    if (filtroCampo3Cliente)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      join cliente in _clientes on qv_venda.venda.ClienteID equals cliente.ID
      from qv_venda_filtro in _filtros
      where qv_venda_filtro.Tipo == eTipo.Campo3Cliente
      where qv_venda_filtro.Id == cliente.Campo3ID
      select qv_venda.qv;

    if (filtroCampo4Cliente)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      join cliente in _clientes on qv_venda.venda.ClienteID equals cliente.ID
      from qv_venda_filtro in _filtros
      where qv_venda_filtro.Tipo == eTipo.Campo4Cliente
      where qv_venda_filtro.Id == cliente.Campo4ID
      select qv_venda.qv;


    if (filtroCampo5Cliente)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      join cliente in _clientes on qv_venda.venda.ClienteID equals cliente.ID
      from qv_venda_filtro in _filtros
      where qv_venda_filtro.Tipo == eTipo.Campo5Cliente
      where qv_venda_filtro.Id == cliente.Campo5ID
      select qv_venda.qv;

    // Custom product fields 1 to 5 each compare one field of the joined product with entries of
    // their own type.
    if (filtroCampo1Produto)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo1Produto)
      where qv_produto_filtro.Id == qv_produto.produto.Campo1ID
      select qv_produto.qv;

    if (filtroCampo2Produto)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo2Produto)
      where qv_produto_filtro.Id == qv_produto.produto.Campo2ID
      select qv_produto.qv;

    if (filtroCampo3Produto)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo3Produto)
      where qv_produto_filtro.Id == qv_produto.produto.Campo3ID
      select qv_produto.qv;

    if (filtroCampo4Produto)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo4Produto)
      where qv_produto_filtro.Id == qv_produto.produto.Campo4ID
      select qv_produto.qv;

    if (filtroCampo5Produto)
      q =
      from qv_produto in q.Join(_produtos, qv => qv.ProdutoID, produto => produto.ID, (qv, produto) => new { qv, produto })
      from qv_produto_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo5Produto)
      where qv_produto_filtro.Id == qv_produto.produto.Campo5ID
      select qv_produto.qv;

    // The custom sale fields compare fields of the joined sale. Block order does not change which
    // rows come out, only how much join work runs first.
    if (filtroCampo1Venda)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      from qv_venda_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo1Venda)
      where qv_venda_filtro.Id == qv_venda.venda.Campo1ID
      select qv_venda.qv;

    if (filtroCampo2Venda)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      from qv_venda_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo2Venda)
      where qv_venda_filtro.Id == qv_venda.venda.Campo2ID
      select qv_venda.qv;

    if (filtroCampo3Venda)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      from qv_venda_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo3Venda)
      where qv_venda_filtro.Id == qv_venda.venda.Campo3ID
      select qv_venda.qv;

    if (filtroCampo4Venda)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      from qv_venda_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo4Venda)
      where qv_venda_filtro.Id == qv_venda.venda.Campo4ID
      select qv_venda.qv;

    if (filtroCampo5Venda)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      from qv_venda_filtro in _filtros.Where(f => f.Tipo == eTipo.Campo5Venda)
      where qv_venda_filtro.Id == qv_venda.venda.Campo5ID
      select qv_venda.qv;

    // Operation type is the last condition, and like the others it adds nothing when its flag is
    // false.
    if (filtroTipoOperacao)
      q =
      from qv_venda in q.Join(_vendas, qv => qv.VendaID, venda => venda.ID, (qv, venda) => new { qv, venda })
      from qv_venda_filtro in _filtros.Where(f => f.Tipo == eTipo.TipoOperacao)
      where qv_venda_filtro.Id == qv_venda.venda.TipoOperacaoID
      select qv_venda.qv;

    // The returned sequence has done no work yet. Every enumeration repeats all joins, so a caller
    // that reuses it may materialize it first.
    return q;
  }
}
