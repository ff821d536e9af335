/*
 * Loads every table of the in-memory sales model from the database in parallel and links the sales
 * to their lines. It also switches all loaded rows on or off, and reapplies filters when the
 * selected period changes. CarregaEntidadesDoBanco fills the shared set fields through GetHashset,
 * reporting progress through one shared running total. After that load it derives the sales,
 * rebuilds the sale lines and builds the operation types, then zeroes the figures the user may not
 * see. AtivaTodasEntidadesAsync and the period methods only work on sets that this load has
 * already filled.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using ValraRen.VirtualDatabase.Helpers;
using ValraRen.VirtualDatabase.Model;
using ValraRen.VirtualDatabase.Services;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Helpers;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public partial class Database : IDisposable
{
    /// <summary>
    /// True when any filter is held or the selected dates differ from the allowed period. For
    /// example, an allowed period of the full year with the whole year still selected and no
    /// filters gives false; moving either end of the selection gives true.
    /// </summary>
    private bool PossuiFiltrosOuPeriodoCustomizado()
    {
        return _filtros.Count > 0 || PeriodoPermitido.Inicial != DataInicialSelecionada || PeriodoPermitido.Final != DataFinalSelecionada;
    }

    /// <summary>
    /// Sets the active flag on every row of each set whose type is active, on a thread-pool thread.
    /// It reads the set fields directly, so it needs CarregaEntidadesDoBanco to have filled them
    /// first.
    /// </summary>
    private async Task AtivaTodasEntidadesAsync(bool ativado)
    {
        await Task.Run(() =>
        {
            if (TipoEstaAtivo(eTipo.Cliente))
                _clientes.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Canal))
                _canais.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Cidade))
                _cidades.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Coringa))
                _coringas.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Estado))
                _estados.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Filial))
                _filiais.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Gerente))
                _gerentes.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Grupo))
                _grupos.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Subgrupo))
                _subgrupos.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Linha))
                _linhas.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Marca))
                _marcas.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Produto))
                _produtos.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Regiao))
                _regioes.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Representante))
                _representantes.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.Segmento))
                _segmentos.AtivaTodas(ativado);

            // Both sales sets are switched whatever types are active, because every sale and sale
            // line takes part in each query.
            _vendas.AtivaTodas(ativado);
            _vendasProduto.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ClienteCampo1))
                _clientesCampos1.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ClienteCampo2))
                _clientesCampos2.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ClienteCampo3))
                _clientesCampos3.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ClienteCampo4))
                _clientesCampos4.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ClienteCampo5))
                _clientesCampos5.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ProdutoCampo1))
                _produtosCampos1.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ProdutoCampo2))
                _produtosCampos2.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ProdutoCampo3))
                _produtosCampos3.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ProdutoCampo4))
                _produtosCampos4.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.ProdutoCampo5))
                _produtosCampos5.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.VendaCampo1))
                _vendasCampos1.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.VendaCampo2))
                _vendasCampos2.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.VendaCampo3))
                _vendasCampos3.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.VendaCampo4))
                _vendasCampos4.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.VendaCampo5))
                _vendasCampos5.AtivaTodas(ativado);

            if (TipoEstaAtivo(eTipo.TipoOperacao))
                _tiposOperacoes.AtivaTodas(ativado);
        });
    }

    /// <summary>
    /// When the same start and end are already selected it returns without reapplying filters. A
    /// change to either end alone is enough to trigger it.
    /// </summary>
    public async Task AplicaPeriodoAsync(Periodo periodo)
    {
        if (periodo.Inicial == DataInicialSelecionada && periodo.Final == DataFinalSelecionada) return;
        // Both dates are stored before AplicaFiltrosAsync runs, so the filters are recomputed
        // against the new period.
        DataInicialSelecionada = periodo.Inicial;
        DataFinalSelecionada = periodo.Final;
        await AplicaFiltrosAsync();
    }

    /// <summary>
    /// Shorthand for loading a table with no completion callback and with the default column list.
    /// </summary>
    private async Task<HashSet<T>> GetHashset<T>(Tipo tipo, IEnumerable<ConjuntoPermissao> permissoes) where T : Entidade
    {
        return await GetHashset<T>(tipo, permissoes, null);
    }

    /// <summary>
    /// Picks the entity implementation from tipo.TipoColuna, lists rows under the given permission
    /// sets, the loaded Tipos and the licence key, then builds a set from them. Items equal under
    /// T's equality are kept once.
    /// </summary>
    private async Task<HashSet<T>> GetHashset<T>(Tipo tipo, IEnumerable<ConjuntoPermissao> permissoes, Action executeOnFinished, string[] nomesColunas = null) where T : Entidade
    {
        IEnumerable<T> enumerable = await EntidadeFactory.GetNovaInstanciaDeEntidade(tipo.TipoColuna).ListaAsync<T>(_stringConexao, tipo, permissoes, Tipos, _chaveLicenca, nomesColunas);
        // The callback runs after the query returns and before the set is built, so progress moves
        // once per finished table.
        executeOnFinished?.Invoke();
        return new HashSet<T>(enumerable);
    }

    /// <summary>
    /// Adds to the shared running total and reports the new total. With a null progress object the
    /// total still grows but nothing is reported.
    /// </summary>
    private void IncrementaProgresso(double valor, IProgress<double> progresso)
    {
        _progressoProcessamento += valor;
        progresso?.Report(_progressoProcessamento);
    }

    /// <summary>
    /// Precondition: Tipos must be set before loading, because every query and the sale lookup
    /// depend on it. Without it the method throws before touching the database.
    /// </summary>
    private async Task CarregaEntidadesDoBanco(Usuario usuario, List<ConjuntoPermissao> filtrosPadrao, IProgress<double> progresso)
    {
        if (Tipos == null)
        {
            throw new Exception();
        }

        // Registers the date handler with Dapper before any query of this load runs, so date
        // columns can be mapped as each table is read.
        SqlMapper.AddTypeHandler(new DapperSqlDateOnlyTypeHandler());
        // Loading progress starts at 0.4. Thirty of the tables below add 0.02 each when done,
        // which comes to 0.6 more.
        _progressoProcessamento = 0.4;

        // All tables load at the same time, each task writing its own field. The sale-line load
        // passes no callback, so it adds no progress. The await returns only after every field has
        // been assigned, and a failure in any load surfaces here.
        await Task.WhenAll
        (
            new List<Task>
            {
                Task.Run(async () => _vendasProduto = await GetHashset<VendaProduto>(Tipo.VendasProduto, filtrosPadrao)),
                Task.Run(async () => _clientes = await GetHashset<Cliente>(Tipo.Cliente, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _produtos = await GetHashset<Produto>(Tipo.Produto, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _cidades = await GetHashset<Cidade>(Tipo.Cidade, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _coringas = await GetHashset<Coringa>(Tipo.Coringa, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _canais = await GetHashset<Canal>(Tipo.Canal, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _estados = await GetHashset<Estado>(Tipo.Estado, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _filiais = await GetHashset<Filial>(Tipo.Filial, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _gerentes = await GetHashset<Gerente>(Tipo.Gerente, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _grupos = await GetHashset<Grupo>(Tipo.Grupo, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _subgrupos = await GetHashset<Subgrupo>(Tipo.Subgrupo, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _linhas = await GetHashset<Linha>(Tipo.Linha, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _marcas = await GetHashset<Marca>(Tipo.Marca, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _regioes = await GetHashset<Regiao>(Tipo.Regiao, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _representantes = await GetHashset<Representante>(Tipo.Representante, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _segmentos = await GetHashset<Segmento>(Tipo.Segmento, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _clientesCampos1 = await GetHashset<ClienteCampo1>(Tipo.ClienteCampo1, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _clientesCampos2 = await GetHashset<ClienteCampo2>(Tipo.ClienteCampo2, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _clientesCampos3 = await GetHashset<ClienteCampo3>(Tipo.ClienteCampo3, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _clientesCampos4 = await GetHashset<ClienteCampo4>(Tipo.ClienteCampo4, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _clientesCampos5 = await GetHashset<ClienteCampo5>(Tipo.ClienteCampo5, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _produtosCampos1 = await GetHashset<ProdutoCampo1>(Tipo.ProdutoCampo1, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _produtosCampos2 = await GetHashset<ProdutoCampo2>(Tipo.ProdutoCampo2, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _produtosCampos3 = await GetHashset<ProdutoCampo3>(Tipo.ProdutoCampo3, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _produtosCampos4 = await GetHashset<ProdutoCampo4>(Tipo.ProdutoCampo4, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _produtosCampos5 = await GetHashset<ProdutoCampo5>(Tipo.ProdutoCampo5, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _vendasCampos1 = await GetHashset<VendaCampo1>(Tipo.VendaCampo1, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _vendasCampos2 = await GetHashset<VendaCampo2>(Tipo.VendaCampo2, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _vendasCampos3 = await GetHashset<VendaCampo3>(Tipo.VendaCampo3, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _vendasCampos4 = await GetHashset<VendaCampo4>(Tipo.VendaCampo4, filtrosPadrao, () => IncrementaProgresso(0.02, progresso))),
                Task.Run(async () => _vendasCampos5 = await GetHashset<VendaCampo5>(Tipo.VendaCampo5, filtrosPadrao, () => IncrementaProgresso(0.02, progresso)))
            }
        );

        // The sale lines must already be loaded at this point, because sales with no line are
        // dropped when the two sets are joined.
        _vendas = await CriaVendasAsync(_vendasProduto, filtrosPadrao);
        // The sale-line set is rebuilt from the sales just derived together with the lines loaded
        // before, so it has to run after CriaVendasAsync.
        _vendasProduto = CriaVendasProduto(_vendas, _vendasProduto);
        // The operation types are built only after both sales sets have been replaced.
        _tiposOperacoes = CriaSaidasDevolucoes();

        // Masking runs after CriaVendasAsync. The return flag depends only on Quantidade, so
        // zeroing monetary fields here cannot change it. It applies only when a user was given;
        // with no user every figure stays visible.
        if (usuario != null)
        {
            // Masking changes each loaded line in place, so every later query over the sale lines
            // sees the zeroed values.
            foreach (var vendaProd in _vendasProduto)
            {
                if (!usuario.PermiteVisualizarValor)
                    vendaProd.Valor = 0;
                if (!usuario.PermiteVisualizarRentabilidade)
                    vendaProd.Rentabilidade = 0;
                if (!usuario.PermiteVisualizarValor1)
                    vendaProd.Valor1 = 0;
                if (!usuario.PermiteVisualizarValor2)
                    vendaProd.Valor2 = 0;
                if (!usuario.PermiteVisualizarValor3)
                    vendaProd.Valor3 = 0;
                if (!usuario.PermiteVisualizarValor4)
                    vendaProd.Valor4 = 0;
                if (!usuario.PermiteVisualizarValor5)
                    vendaProd.Valor5 = 0;
            }
        }

        // Reports 1 whatever total the increments reached.
        progresso?.Report(1);

        ConfguraIndexadoresEtabelasComConjuntoDePermissoesBloqueado();
    }

    /// <summary>
    /// Loads the sales under the same permission sets as the other tables and keeps those with
    /// at least one of the given lines. A sale counts as a return when at least one line has a
    /// negative quantity and none has a positive one.
    /// </summary>
    private async Task<HashSet<Venda>> CriaVendasAsync(HashSet<VendaProduto> vendasProdutos, IEnumerable<ConjuntoPermissao> permissoes)
    {
        // Every Venda column is mapped, whatever types are active, so each optional dimension
        // gets its slot in Campos before any Venda is read.
        Venda.IniciaCamposVenda(new Dictionary<eTipo, int>
        {
            [eTipo.Regiao] = 0,
            [eTipo.Gerente] = 1,
            [eTipo.Canal] = 2,
            [eTipo.Segmento] = 3,
            [eTipo.Coringa] = 4,
            [eTipo.Campo1] = 5,
            [eTipo.Campo2] = 6,
            [eTipo.Campo3] = 7,
            [eTipo.Campo4] = 8,
            [eTipo.Campo5] = 9,
        });

        // Tipos.First throws when no loaded type has the Venda column type, so a Venda entry is
        // required.
        HashSet<Venda> vendas = await GetHashset<Venda>(Tipos.First(t => t.TipoColuna == eTipo.Venda), permissoes);

        // The inner join pairs each sale with each of its lines by ID, then groups the lines back
        // under their sale. Sales with no matching line drop out here. Devolucao is set on the
        // sale object itself.
        return vendas.Join(vendasProdutos, v => v.ID, vp => vp.VendaID, (venda, vendaProduto) => (venda, vendaProduto))
            .GroupBy(a => a.venda, a => a.vendaProduto)
            .Select(g =>
            {
                // Lines with zero quantity count toward neither side. For quantities -2 and 0 the
                // sale is a return. For -2 and 3 it is not, and for 0 alone it is not either,
                // because no line is negative.
                g.Key.Devolucao = g.Any(v => v.Quantidade < 0) && !g.Any(v => v.Quantidade > 0);
                return g.Key;
            })
            .ToHashSet();
    }

    /// <summary>
    /// Every query over the loaded sets is a LINQ join, so there is no index or blocked table to
    /// prepare after the load.
    /// </summary>
    private void ConfguraIndexadoresEtabelasComConjuntoDePermissoesBloqueado()
    {
    }
}
