/*
 * Builds the in-memory data set for one optional user in a single `LoadAsync` call. It first reads
 * that user's permission sets and uses them as filters for every `GetHashset` load. Lookup tables
 * are loaded in parallel, while the sales-item, client and product loads run alongside them. Sales
 * headers are then built from the sales items and flagged as returns, and value fields are zeroed
 * according to the user's permissions. `IncrementaProgresso` reports progress along the way, and
 * `TipoFields` prepares the column layout of `Venda` before the headers are loaded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Helpers;
using Cyreren.Helpers.Generics;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public partial class Database : IDisposable
{
    /// <summary>
    /// Returns a success result, or an error result wrapping any exception thrown during loading.
    /// An exception from a `Tipos.First` lookup with no matching type, or from any awaited load,
    /// ends up in the catch, so callers must inspect the result instead of catching.
    /// </summary>
    public async Task<VirtualDatabaseResult> LoadAsync(int? usuarioID, int idioma, IProgress<double> progresso = null)
    {
        try
        {
            // With no user ID, this list stays empty and the user stays null, so the loads below
            // get an empty filter list and no value masking happens.
            List<ConjuntoPermissao> filtrosPadrao = new();
            Usuario usuario = null;

            if (usuarioID != null)
            {
                filtrosPadrao = await _hashsets.ConjuntoPermissao.Get(usuario => usuario.State == StateModel.Unchanged && usuario.UsuarioID == usuarioID
                ).ToListAsync();

                usuario = await _hashsets.Usuario.GetFirstAsync(
                    usuario => usuario.State == StateModel.Unchanged && usuario.ID == usuarioID
                    );

                // Trims the user's permission sets before they serve as filters for every load in
                // this method.
                ConjuntoPermissao.FiltraAtributosSeNecessario(filtrosPadrao, usuario);
            }

            // These three loads are started and kept as tasks, rather than awaited inside
            // `WhenAll`, because their results are needed after the lookup tables finish. Together
            // they add 0.4 of the progress total.
            var vendasProdutoTask = Task.Run(async () =>
            {
                var ret = await GetHashset<VendaProduto>(
                    Tipos.First(t => t.TipoColuna == eTipo.VendaProduto),
                    filtrosPadrao
                    );
                IncrementaProgresso(0.2d, progresso);
                return ret;
            });
            var clientesTask = Task.Run(async () =>
            {
                var ret = await GetHashset<Cliente>(
                    Tipos.First(t => t.TipoColuna == eTipo.Cliente),
                    filtrosPadrao
                    );
                IncrementaProgresso(0.1d, progresso);
                return ret;
            });
            var produtosTask = Task.Run(async () =>
            {
                var ret = await GetHashset<Produto>(
                    Tipos.First(t => t.TipoColuna == eTipo.Produto),
                    filtrosPadrao
                    );
                IncrementaProgresso(0.1d, progresso);
                return ret;
            });

            // Each lookup load writes its own field, so the tasks do not share a target. `WhenAll`
            // completes only when all of them finish and rethrows a failure, which reaches the
            // catch below.
            await Task.WhenAll(
                Task.Run(async () => _cidades = await GetHashset<Cidade>(
                    Tipos.First(t => t.TipoColuna == eTipo.Cidade),
                    filtrosPadrao
                    )),
                Task.Run(async () => _coringas = await GetHashset<Coringa>(
                    Tipos.First(t => t.TipoColuna == eTipo.Coringa1),
                    filtrosPadrao
                    )),
                Task.Run(async () => _canais = await GetHashset<Canal>(
                    Tipos.First(t => t.TipoColuna == eTipo.Canal),
                    filtrosPadrao
                    )),
                Task.Run(async () => _estados = await GetHashset<Estado>(
                    Tipos.First(t => t.TipoColuna == eTipo.Pais),
                    filtrosPadrao
                    )),
                Task.Run(async () => _filiais = await GetHashset<Filial>(
                    Tipos.First(t => t.TipoColuna == eTipo.RedeComercial),
                    filtrosPadrao
                    )),
                Task.Run(async () => _gerentes = await GetHashset<Gerente>(
                    Tipos.First(t => t.TipoColuna == eTipo.BU),
                    filtrosPadrao
                    )),
                Task.Run(async () => _grupos = await GetHashset<Grupo>(
                    Tipos.First(t => t.TipoColuna == eTipo.Grupo),
                    filtrosPadrao
                    )),
                Task.Run(async () => _subgrupos = await GetHashset<Subgrupo>(
                    Tipos.First(t => t.TipoColuna == eTipo.Subgrupo),
                    filtrosPadrao
                    )),
                Task.Run(async () => _linhas = await GetHashset<Linha>(
                    Tipos.First(t => t.TipoColuna == eTipo.Linha),
                    filtrosPadrao
                    )),
                Task.Run(async () => _marcas = await GetHashset<Marca>(
                    Tipos.First(t => t.TipoColuna == eTipo.Fornecedor),
                    filtrosPadrao
                    )),
                Task.Run(async () => _regioes = await GetHashset<Regiao>(
                    Tipos.First(t => t.TipoColuna == eTipo.Regiao),
                    filtrosPadrao
                    )),
                Task.Run(async () => _representantes = await GetHashset<Representante>(
                    Tipos.First(t => t.TipoColuna == eTipo.Representante),
                    filtrosPadrao
                    )),
                Task.Run(async () => _segmentos = await GetHashset<Segmento>(
                    Tipos.First(t => t.TipoColuna == eTipo.Segmento),
                    filtrosPadrao
                    )),
                Task.Run(async () => _clienteCampo1 = await GetHashset<ClienteCampo1>(
                    Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo1),
                    filtrosPadrao
                    )),
                Task.Run(async () => _clienteCampo2 = await GetHashset<ClienteCampo2>(
                    Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo2),
                    filtrosPadrao
                    )),
                Task.Run(async () => _clienteCampo3 = await GetHashset<ClienteCampo3>(
                    Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo3),
                    filtrosPadrao
                    )),
                Task.Run(async () => _clienteCampo4 = await GetHashset<ClienteCampo4>(
                    Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo4),
                    filtrosPadrao
                    )),
                Task.Run(async () => _clienteCampo5 = await GetHashset<ClienteCampo5>(
                    Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo5),
                    filtrosPadrao
                    )),
                Task.Run(async () => _produtoCampo1 = await GetHashset<ProdutoCampo1>(
                    Tipos.First(t => t.TipoColuna == eTipo.ProdutoCampo1),
                    filtrosPadrao
                    )),
                Task.Run(async () => _produtoCampo2 = await GetHashset<ProdutoCampo2>(
                    Tipos.First(t => t.TipoColuna == eTipo.ProdutoCampo2),
                    filtrosPadrao
                    )),
                Task.Run(async () => _produtoCampo3 = await GetHashset<ProdutoCampo3>(
                    Tipos.First(t => t.TipoColuna == eTipo.ProdutoCampo3),
                    filtrosPadrao
                    )),
                Task.Run(async () => _produtoCampo4 = await GetHashset<ProdutoCampo4>(
                    Tipos.First(t => t.TipoColuna == eTipo.ProdutoCampo4),
                    filtrosPadrao
                    )),
                Task.Run(async () => _produtoCampo5 = await GetHashset<ProdutoCampo5>(
                    Tipos.First(t => t.TipoColuna == eTipo.ProdutoCampo5),
                    filtrosPadrao
                    )),
                Task.Run(async () => _vendaCampo1 = await GetHashset<VendaCampo1>(
                    Tipos.First(t => t.TipoColuna == eTipo.VendaCampo1),
                    filtrosPadrao
                    )),
                Task.Run(async () => _vendaCampo2 = await GetHashset<VendaCampo2>(
                    Tipos.First(t => t.TipoColuna == eTipo.VendaCampo2),
                    filtrosPadrao
                    )),
                Task.Run(async () => _vendaCampo3 = await GetHashset<VendaCampo3>(
                    Tipos.First(t => t.TipoColuna == eTipo.VendaCampo3),
                    filtrosPadrao
                    )),
                Task.Run(async () => _vendaCampo4 = await GetHashset<VendaCampo4>(
                    Tipos.First(t => t.TipoColuna == eTipo.VendaCampo4),
                    filtrosPadrao
                    )),
                Task.Run(async () => _vendaCampo5 = await GetHashset<VendaCampo5>(
                    Tipos.First(t => t.TipoColuna == eTipo.VendaCampo5),
                    filtrosPadrao
                    ))
                );

            // Called before `GeraUniqueVenda` loads the `Venda` rows, because it passes the active
            // sales columns to `Venda.IniciaCamposVenda`.
            ICollection<string> camposVendaCSV = TipoFields();
            _vendasProduto = await vendasProdutoTask;

            _clientes = await clientesTask;
            _produtos = await produtosTask;

            // Needs `_vendasProduto`, so it must come after the sales-item task has been awaited.
            _vendas = await GeraUniqueVenda(_vendasProduto);

            IncrementaProgresso(0.1d, progresso);

            // Masking applies only when a user record was found. Each disabled permission sets
            // that field to 0 on every loaded sales item, after `_vendas` has been built from
            // them.
            if (usuario != null)
            {
                if (!usuario.PermiteVisualizarValor)
                    foreach (var vendaProd in _vendasProduto)
                        vendaProd.Valor = 0;

                if (!usuario.PermiteVisualizarRentabilidade)
                    foreach (var vendaProd in _vendasProduto)
                        vendaProd.Rentabilidade = 0;

                if (!usuario.PermiteVisualizarValor1)
                    foreach (var vendaProd in _vendasProduto)
                        vendaProd.Valor1 = 0;

                if (!usuario.PermiteVisualizarValor2)
                    foreach (var vendaProd in _vendasProduto)
                        vendaProd.Valor2 = 0;

                if (!usuario.PermiteVisualizarValor3)
                    foreach (var vendaProd in _vendasProduto)
                        vendaProd.Valor3 = 0;

                if (!usuario.PermiteVisualizarValor4)
                    foreach (var vendaProd in _vendasProduto)
                        vendaProd.Valor4 = 0;

                if (!usuario.PermiteVisualizarValor5)
                    foreach (var vendaProd in _vendasProduto)
                        vendaProd.Valor5 = 0;
            }

            return VirtualDatabaseResult.CreateSuccess();

            // A local function, so it can use the same `filtrosPadrao` as the other loads.
            async Task<HashSet<Venda>> GeraUniqueVenda(HashSet<VendaProduto> vendasProdutos)
            {
                HashSet<Venda> vendas = await GetHashset<Venda>(
                    Tipos.First(t => t.TipoColuna == eTipo.Venda),
                    filtrosPadrao
                    );

                // An inner join: a `Venda` with no matching `VendaProduto` is absent from the
                // result, so the returned set can be smaller than the loaded one.
                IEnumerable<(Venda venda, VendaProduto vendaProduto)> joined = vendas.Join(inner: vendasProdutos,
                                                                               outerKeySelector: v => v.ID,
                                                                               innerKeySelector: vp => vp.VendaID,
                                                                               resultSelector: (venda, vendaProduto) => (venda, vendaProduto));

                // Groups the sales items under their `Venda` key, using `Venda`'s equality.
                IEnumerable<IGrouping<Venda, VendaProduto>> joined1 = joined.GroupBy(a => a.venda,
                                                                           a => a.vendaProduto);

                // A sale is a return only if at least one item has a negative quantity and none
                // has a positive one. For example, quantities -2 and -1 give true, -2 and 3 give
                // false, and a single 0 gives false.
                IEnumerable<(IGrouping<Venda, VendaProduto> g, bool ehDevolucao)> joined2 = joined1.Select(g => (g, ehDevolucao: g.Any(v => v.Quantidade < 0) && !g.Any(v => v.Quantidade > 0)));

                IEnumerable<(Venda venda, bool ehDevolucao)> joined3 = joined2.Select(a => (a.g.Key, a.ehDevolucao));

                // Sets `Devolucao` on the loaded `Venda` objects themselves rather than on copies.
                // The flag is written when `ToHashSet` enumerates the sequence.
                IEnumerable<Venda> ret = joined3.Select(x => { Venda a = x.venda; a.Devolucao = x.ehDevolucao; return a; });

                return ret.ToHashSet();
            }
        }
        catch (Exception ex)
        {
            return VirtualDatabaseResult.CreateError(ex);
        }
    }

    /// <summary>
    /// Spreads a step's share of progress over `_totalProgressQueries`. For example, with 4 queries
    /// a 0.2 step adds 0.05 to `ProgressoAtual`. When the count is 0 or less, nothing is added but
    /// the current value is still reported.
    /// </summary>
    private void IncrementaProgresso(double total, IProgress<double> progresso)
    {
        var incremento = _totalProgressQueries > 0 ? total / _totalProgressQueries : 0;
        ProgressoAtual += incremento;
        // The running total is reported, not the increment, so `progresso` receives a cumulative
        // value and may be null.
        progresso?.Report(ProgressoAtual);
    }

    /// <summary>
    /// Returns the sales column names: six fixed ones, then one ID column for each active type, in
    /// a fixed order.
    /// </summary>
    private List<string> TipoFields()
    {
        List<string> retorno = new List<string> { "ID", "FilialID", "RepresentanteID", "ClienteID", "Emissao", "Nota" };
        // Maps each active optional type to its position among the optional columns only. Its list
        // position is that number plus 6.
        Dictionary<eTipo, int> tipoIndexedSortedByGroup = new();

        // Advanced only when a type is active, so the positions stay consecutive. For example, if
        // `Regiao` is inactive but `BU` and `Segmento` are active, `BU` gets 0 (`GerenteID`, list
        // position 6) and `Segmento` gets 1 (`SegmentoID`, list position 7).
        int index = 0;

        if (TipoEstaAtivo(eTipo.Regiao))
        {
            retorno.Add("RegiaoID");
            tipoIndexedSortedByGroup.Add(eTipo.Regiao, index++);
        }
        if (TipoEstaAtivo(eTipo.BU))
        {
            retorno.Add("GerenteID");
            tipoIndexedSortedByGroup.Add(eTipo.BU, index++);
        }
        if (TipoEstaAtivo(eTipo.Segmento))
        {
            retorno.Add("SegmentoID");
            tipoIndexedSortedByGroup.Add(eTipo.Segmento, index++);
        }
        if (TipoEstaAtivo(eTipo.Canal))
        {
            retorno.Add("CanalID");
            tipoIndexedSortedByGroup.Add(eTipo.Canal, index++);
        }
        if (TipoEstaAtivo(eTipo.Coringa1))
        {
            retorno.Add("CoringaID");
            tipoIndexedSortedByGroup.Add(eTipo.Coringa1, index++);
        }
        if (TipoEstaAtivo(eTipo.VendaCampo1))
        {
            retorno.Add("Campo1ID");
            tipoIndexedSortedByGroup.Add(eTipo.VendaCampo1, index++);
        }
        if (TipoEstaAtivo(eTipo.VendaCampo2))
        {
            retorno.Add("Campo2ID");
            tipoIndexedSortedByGroup.Add(eTipo.VendaCampo2, index++);
        }
        if (TipoEstaAtivo(eTipo.VendaCampo3))
        {
            retorno.Add("Campo3ID");
            tipoIndexedSortedByGroup.Add(eTipo.VendaCampo3, index++);
        }
        if (TipoEstaAtivo(eTipo.VendaCampo4))
        {
            retorno.Add("Campo4ID");
            tipoIndexedSortedByGroup.Add(eTipo.VendaCampo4, index++);
        }
        if (TipoEstaAtivo(eTipo.VendaCampo5))
        {
            retorno.Add("Campo5ID");
            tipoIndexedSortedByGroup.Add(eTipo.VendaCampo5, index++);
        }

        // Passes the position map to `Venda` as a side effect. This is why `LoadAsync` calls this
        // method even though it does not use the returned list afterwards.
        Venda.IniciaCamposVenda(tipoIndexedSortedByGroup);

        return retorno;
    }
}
