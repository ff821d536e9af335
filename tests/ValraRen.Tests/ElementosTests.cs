using Cyreren.Services.Model;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using Cliente = ValraRen.Model.Elemento.Cliente;
using Estado = ValraRen.Model.Elemento.Estado;

namespace ValraRen.Tests;

/// <summary>
/// The dated totals of the Model elements on the BancoVendas file; with a filter on Alfa, the
/// out-of-period sets hold Alfa alone and all the sales stay in the full sets.
/// </summary>
public class ElementosTests
{
    private static readonly DateOnly Inicio = new(2024, 1, 1), Fim = new(2024, 12, 31);

    private static async Task<Database> Carrega(bool filtraAlfa = false)
    {
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        if (filtraAlfa)
            await db.AdicionaFiltrosAsync([new Filtro(eTipo.Cliente, 1, "Alfa")]);
        return db;
    }

    [Fact]
    public async Task EstadosPorClienteComTodasAsVendasContamTodosOsCompradores()
    {
        var db = await Carrega(filtraAlfa: true);

        var totais = new Estado(db).GetTotalPorEntidade(new Cliente(db), Inicio, Fim, true);

        Assert.Equal([1, 2, 3, 5, 6], totais.Keys.Select(x => x.ID).Order());
        Assert.All(totais.Values, estados => Assert.Equal(1, estados));
    }

    [Fact]
    public async Task LinhasPorRedeDeClientesComTodasAsVendasTrazemTodasAsLinhas()
    {
        var db = await Carrega(filtraAlfa: true);

        Assert.Equal(BancoVendas.Vendas.Length, new ClienteAgrupado(db).GetQueryVendasProdutos(true).Count());
    }

    [Fact]
    public async Task TempoDeVidaNoPeriodoEAMediaDosClientes()
    {
        var db = await Carrega();

        // Both ends count: Alfa 346 days, Beta 32, Gama 1, Epsilon 302, Zeta 183.
        Assert.Equal(172.8, new TempoDeVidaCliente(db).GetTotal(Inicio, Fim), 6);
    }

    [Fact]
    public async Task ValorMensalComTodasAsVendasIgnoraOFiltro()
    {
        var db = await Carrega(filtraAlfa: true);

        // January and February: Alfa 100, Beta 400 in 32 days (375 a month), Epsilon 150, Zeta 80.
        Assert.Equal(176.25, new ValorMensalPorCliente(db).GetTotal(Inicio, new DateOnly(2024, 2, 29), true), 6);
    }
}
