using Autofac;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Status;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Tests;

/// <summary>The client screen's overview on the file BancoVendas makes.</summary>
public class VisaoGeralClienteTests
{
    [Fact]
    public async Task StatusDoClientePorMes()
    {
        // The overview reads the activity months from the user's preferences, as the program does.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), $"valra-{Guid.NewGuid():N}"));
        var preferencias = Preferencias.LoadPreferencias();
        preferencias.Atividade_MesesInativo = 6;
        preferencias.Atividade_MesesQuaseInativo = 3;
        preferencias.Atividade_MesesNovo = 3;
        AppContainer.Build(builder => builder.RegisterInstance<IPreferencias>(preferencias));
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);

        // Epsilon bought on 5 January and came back on 1 November.
        var status = StatusMes.UltimosMeses(db, 5, ConfiguracoesAtividade.GetFromPreferences(), preferencias.DesconsiderarDevolucoes);

        Assert.Equal(
            [
                eTipoAtividade.Novo, eTipoAtividade.Novo, eTipoAtividade.Novo,
                eTipoAtividade.QuaseInativo, eTipoAtividade.QuaseInativo, eTipoAtividade.QuaseInativo,
                eTipoAtividade.Inativo, eTipoAtividade.Inativo, eTipoAtividade.Inativo, eTipoAtividade.Inativo,
                eTipoAtividade.Recuperado, eTipoAtividade.Recuperado,
            ],
            status.Select(x => x.Status));
    }
}
