using Cyreren.Core.Licenciamento;
using Newtonsoft.Json;
using Xunit;

namespace Cyreren.Core.Tests;

public class LicencaTests
{
    [Fact]
    public async Task ServerRefusalGivesBlockedLicenceValidForSevenDaysOffline()
    {
        using var servidor = new ServidorCrm();

        var licenca = await Licenca.GetLicencaAsync("CHAVE-RECUSADA", eSistema.Analise);

        Assert.Equal(eStatusLicenca.LicencaBloqueada, licenca.StatusLicenca);
        Assert.Equal("CHAVE-RECUSADA", licenca.Chave);
        Assert.Equal(DateTime.Today.AddDays(7), licenca.Validade);
    }

#if NETFRAMEWORK
    // The offline copy is DPAPI-encrypted (ProtectedData), which works under Mono but not on .NET 10 outside Windows.
    [Fact]
    public async Task OfflineCopyHoldsForSevenDaysThenBlocks()
    {
        using var porta = Ambiente.Porta(); // nothing listens on 5101: the server cannot be reached
        var backup = Path.Combine(Helpers.PastasPadrao.GetPastaCyreren(), "licenca.backup");
        Directory.CreateDirectory(Path.GetDirectoryName(backup));
        void Copia(DateTime validade) => File.WriteAllText(backup, Criptografia.Criptografia.EncriptarParaUsuarioAtual(
            JsonConvert.SerializeObject(new Licenca("Empresa", eStatusLicenca.Validado, "CHAVE-LOCAL", validade))));

        File.Delete(backup);
        Assert.Equal(eStatusLicenca.Demonstracao, (await Licenca.GetLicencaAsync("CHAVE-LOCAL", eSistema.Analise)).StatusLicenca);

        Copia(DateTime.Today);
        var valida = await Licenca.GetLicencaAsync("CHAVE-LOCAL", eSistema.Analise);
        Assert.Equal(eStatusLicenca.Validado, valida.StatusLicenca);
        Assert.Equal("Empresa", valida.RazaoSocial);

        Copia(DateTime.Today.AddDays(-1));
        Assert.Equal(eStatusLicenca.LicencaBloqueada, (await Licenca.GetLicencaAsync("CHAVE-LOCAL", eSistema.Analise)).StatusLicenca);
        Assert.Equal("CHAVE-LOCAL", (await Licenca.GetLicencaAsync(eSistema.Analise)).Chave);
    }
#endif
}
