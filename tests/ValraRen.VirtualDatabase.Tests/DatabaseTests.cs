/*
 * Checks the loaded Database against files built by BancoVendas. The tests cover the full load and
 * its derived flags, a permission-restricted load with values hidden, global filters and their
 * removal, and a selected period versus the whole-period views. They also cover queries that read
 * past the filters, the demo overload, a password-protected file and a file without sales. Each
 * test builds its own file, mostly through Carrega.
 */
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Model;
using Xunit;

namespace ValraRen.VirtualDatabase.Tests;

public class DatabaseTests
{
    /// <summary>
    /// Passes an empty key and no progress reporter, and an empty permission list when none is
    /// given.
    /// </summary>
    private static Task<Database> Carrega(Usuario? usuario = null, List<ConjuntoPermissao>? permissoes = null) =>
        Database.GetVirtualDatabase(BancoVendas.Cria(), "", usuario!, permissoes ?? [], null!);

    [Fact]
    public async Task CarregaTodasAsVendasComPeriodoMedidasEDevolucoes()
    {
        var progresso = new List<double>();
        // Progress values are collected so that the last one can be checked once loading ends,
        // where 1 marks completion.
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], new SincronoProgress(progresso));

        Assert.Equal([1, 2, 3], db.TodasVendas.Select(v => v.ID).Order());
        Assert.Equal(4, db.TodasVendasProduto.Count());
        Assert.Equal(3, db.TodosClientes.Count());
        Assert.Equal(1.5, db.TodasVendasProduto.Single(vp => vp.ID == 1).Quantidade);
        Assert.Equal(new DateOnly(2024, 2, 15), db.TodasVendas.Single(v => v.ID == 2).Emissao);
        Assert.Equal(1, db.TodasVendas.Single(v => v.ID == 2).RegiaoID);
        Assert.Equal("NF2", db.TodasVendas.Single(v => v.ID == 2).Nome);
        // The allowed period runs from the earliest emission to the latest: 10 Jan (sale 1) to 20
        // Mar (sale 3).
        Assert.Equal(new DateOnly(2024, 1, 10), db.PeriodoPermitido.Inicial);
        Assert.Equal(new DateOnly(2024, 3, 20), db.PeriodoPermitido.Final);
        Assert.True(db.PossuiValor);
        Assert.False(db.PossuiLitros);
        // Clients 1 and 2 share CnpjInicio 11111111, so a network exists.
        Assert.True(db.PossuiRedesDeClientes);
        Assert.True(db.PossuiDevolucoes);
        Assert.Equal([3], db.TodasVendas.Where(v => v.Devolucao).Select(v => v.ID));
        Assert.Equal([4], db.TodasVendasProduto.Where(vp => vp.Devolucao).Select(vp => vp.ID));
        Assert.Equal(2, db.TodosTiposOperacoes.Count());
        Assert.Equal(1, progresso.Last());
    }

    [Fact]
    public async Task CarregaApenasOPermitidoEEscondeValoresSemPermissao()
    {
        var usuario = new Usuario { Id = 5, PermiteVisualizarValor = false };
        var permissoes = new List<ConjuntoPermissao> { new() { new Permissao { Tipo = eTipo.Estado, Valor = "SP" } } };

        var db = await Carrega(usuario, permissoes);

        Assert.Equal([1], db.TodasVendas.Select(v => v.ID));
        Assert.Equal([1, 2], db.TodasVendasProduto.Select(vp => vp.ID).Order());
        Assert.Equal([1], db.TodosClientes.Select(c => c.ID));
        Assert.Equal(["SP"], db.TodosEstados.Select(e => e.Nome));
        // Without PermiteVisualizarValor, every line reads Valor 0 and Rentabilidade 1, and
        // PossuiValor turns false.
        Assert.All(db.TodasVendasProduto, vp => Assert.Equal(0m, vp.Valor));
        Assert.All(db.TodasVendasProduto, vp => Assert.Equal(1m, vp.Rentabilidade));
        Assert.False(db.PossuiValor);
    }

    [Fact]
    public async Task FiltroGlobalRestringeAsVisoesEVoltaAoRemover()
    {
        var db = await Carrega();

        await db.AdicionaFiltrosAsync([new Filtro(eTipo.Cliente, 2, "Alfa Rio")]);

        Assert.Equal([2], db.Vendas.Select(v => v.ID));
        Assert.Equal([3], db.VendasProduto.Select(vp => vp.ID));
        Assert.Equal([2], db.Clientes.Select(c => c.ID));
        Assert.Equal(["Niteroi"], db.Cidades.Select(c => c.Nome));
        Assert.Equal(3, db.TodasVendas.Count());
        Assert.True(db.PossuiResultadosFiltrados);

        await db.RemoveTodosOsFiltrosAsync(true);

        Assert.Equal(3, db.Vendas.Count());
    }

    [Fact]
    public async Task PeriodoSelecionadoRestringeVendasMasNaoAsVisoesDoPeriodoTodo()
    {
        var db = await Carrega();

        // 1 Feb to 31 Mar keeps sales 2 (15 Feb) and 3 (20 Mar) and drops sale 1 (10 Jan). The
        // ForaPeriodo views still cover every sale.
        await db.AplicaPeriodoAsync(new Periodo(new DateOnly(2024, 2, 1), new DateOnly(2024, 3, 31)));

        Assert.Equal([2, 3], db.Vendas.Select(v => v.ID).Order());
        Assert.Equal([2, 3], db.Clientes.Select(c => c.ID).Order());
        Assert.Equal([1, 2, 3], db.VendasForaPeriodo.Select(v => v.ID).Order());
        Assert.Equal([1, 2, 3], db.ClientesForaPeriodo.Select(c => c.ID).Order());
        Assert.Equal(3, db.TodasVendas.Count());
        Assert.Equal(new DateOnly(2024, 2, 1), db.GetPeriodoSelecionado().Inicial);
        var linhasNoPeriodo = await new VendaProduto().GetVendasProdutosAsync(db, false, new DateOnly(2024, 1, 10), new DateOnly(2024, 2, 15));
        Assert.Equal([1, 2, 3], linhasNoPeriodo.Select(e => e.Entidade!.ID).Order());
    }

    [Fact]
    public async Task CoringaSemApenasFiltradosLeTambemAsVendasForaDoFiltro()
    {
        var db = await Carrega();
        await db.AdicionaFiltrosAsync([new Filtro(eTipo.Cliente, 2, "Alfa Rio")]);

        var todas = await new Coringa().GetVendasProdutosAsync(db, false);
        var filtradas = await new Coringa().GetVendasProdutosAsync(db, true);

        Assert.Equal([1, 2, 3, 4], todas.Select(e => e.VendaProduto!.ID).Order());
        Assert.Equal([3], filtradas.Select(e => e.VendaProduto!.ID));
    }

    [Fact]
    public async Task ConsultaPorRedeDeClientesUsaOsFiltrosDadosETodasAsLinhas()
    {
        var db = await Carrega();
        await db.AdicionaFiltrosAsync([new Filtro(eTipo.Cliente, 3, "Beta")]);

        // The filters given are used instead of the active client 3 filter, yielding the lines of
        // clients 1 and 2, the pair sharing a CNPJ root.
        var linhas = db.GetVendasProdutoFromFiltros([new Filtro(eTipo.CnpjAbertura, 1, "Alfa")]).ToList();

        Assert.Equal([1, 2, 3], linhas.Select(vp => vp.ID).Order());
    }

    [Fact]
    public async Task DemonstracaoCarregaSemChaveNemPermissoes()
    {
        // The two-argument overload takes no key and no permissions; with no filter, Vendas
        // matches every sale.
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), null!);

        Assert.Equal(3, db.TodasVendas.Count());
        Assert.Equal(3, db.Vendas.Count());
    }

    [Fact]
    public async Task BancoCriptografadoAbreSoComAChaveDaLicenca()
    {
        var caminho = BancoVendas.Cria();
        // Once a password is set on the file, it opens only with that key, and any other key makes
        // the load throw.
        Cyreren.Services.Helpers.DatabaseHelpers.AplicaSenha(caminho, "CHAVE-1");

        Assert.Equal(3, (await Database.GetVirtualDatabase(caminho, "CHAVE-1", null!, [], null!)).TodasVendas.Count());
        await Assert.ThrowsAsync<Exception>(() => Database.GetVirtualDatabase(caminho, "CHAVE-2", null!, [], null!));
    }

    [Fact]
    public async Task BancoSemVendasLancaEmptyDatabaseException()
    {
        // The schema and lookups exist but Venda is empty, which the load rejects with
        // EmptyDatabaseException.
        await Assert.ThrowsAsync<EmptyDatabaseException>(() => Database.GetVirtualDatabase(BancoVendas.Cria(comVendas: false), null!));
    }

    /// <summary>
    /// Unlike Progress&lt;T&gt;, Report runs on the caller's thread with no posting to a context,
    /// so every value is in the list once loading returns. The lock makes calls from several
    /// threads append one at a time.
    /// </summary>
    private sealed class SincronoProgress(List<double> valores) : IProgress<double>
    {
        public void Report(double value)
        {
            lock (valores)
                valores.Add(value);
        }
    }
}
