using Autofac;
using Cyreren.Helpers.Datas;
using Cyreren.Services;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Tests;

[CollectionDefinition(nameof(MapasTests), DisableParallelization = true)]
public class MapasTestsSemParalelo;

/// <summary>
/// The activity map's page (installed under AppData's Cyreren/Mapas/modulos, as the start copies the
/// build's Cyreren folder) is copied with the customers' data written beside it. Alone, since the
/// other classes change the AppData folder (XDG_CONFIG_HOME) as they run.
/// </summary>
[Collection(nameof(MapasTests))]
public class MapasTests
{
    [Fact]
    public async Task MapaDeAtividadeCopiaAPaginaComOsClientesAoLado()
    {
        // AppData is only read when its folder exists.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"valra-{Guid.NewGuid():N}")).FullName);
        var modulo = Path.Combine(PastasPadrao.GetPastaMapas(), "modulos", "mapa_atividade_cliente");
        Directory.CreateDirectory(modulo);
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Cyreren", "Mapas", "modulos", "mapa_atividade_cliente", "mapa.html"), Path.Combine(modulo, "mapa.html"));
        AppContainer.Build(builder => builder.RegisterInstance<IPreferencias>(Preferencias.LoadPreferencias()));
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        await db.AplicaPeriodoAsync(new Periodo(new DateOnly(2024, 1, 1), new DateOnly(2024, 12, 20)));

        var pasta = Path.GetDirectoryName((await MapaAtividadeClienteUrlServices.GetUrlMapaAtividadeCliente(db)).LocalPath)!;

        Assert.True(File.Exists(Path.Combine(pasta, "mapa.html")));
        var dados = File.ReadAllText(Path.Combine(pasta, "dados.json"));
        Assert.StartsWith("data=", dados);
        var clientes = JArray.Load(new JsonTextReader(new StringReader(dados["data=".Length..])) { DateParseHandling = DateParseHandling.None });
        // Delta never bought: not on the map.
        Assert.Equal(["Alfa", "Beta", "Epsilon", "Gama", "Zeta"], clientes.Select(c => (string)c["Cliente"]!).Order());
        Assert.All(clientes, c => Assert.False(string.IsNullOrEmpty((string?)c["Status"])));
        Assert.Equal("2024-12-20", (string)clientes.Single(c => (string)c["Cliente"]! == "Alfa")["UltimaVenda"]!);
    }
}
