/*
 * Round-trips a database through the cloud helpers: packed with LZMA and a password zip, copied
 * into the server's data folder for the customer, then detected as new and downloaded back byte
 * for byte.
 */
using Cyreren.Core.Helpers;
using Xunit;

namespace Cyreren.Core.Tests;

public class NuvemTests
{
    [Fact]
    public async Task UploadedDatabaseZipWithKeyAndLzmaComesBackFromTheCloud()
    {
        using var servidor = new ServidorCrm();
        const string chave = "CHAVE-NUVEM";
        servidor.Cliente(chave, "{}");
        var banco = Ambiente.Banco("CREATE TABLE X_VERSAO (VERSAO INTEGER); INSERT INTO X_VERSAO VALUES (5);");

        // As the Integrador packs it for upload: LZMA, then a stored zip with the licence key as password.
        var lzma = await CompactHelpers.CompactLZMAFile(banco);
        var zip = CompactHelpers.CompactZipFile(lzma, chave, true);
        File.Copy(zip, Path.Combine(servidor.Dados, "clientes", chave, "database.zip"));
        // With the wrong password, unzipping throws, so the licence key is what opens the zip.
        Assert.ThrowsAny<Exception>(() => CompactHelpers.DescompactZipFile(zip, banco + ".errada", "outra chave"));

        Assert.True(await CloudDatabaseHelpers.HasNewCloudDatabaseAsync(chave));
        var caminho = await CloudDatabaseHelpers.DownloadDatabase(chave);

        Assert.Equal(File.ReadAllBytes(banco), File.ReadAllBytes(caminho));
        // Once downloaded, the same upload no longer counts as new.
        Assert.False(await CloudDatabaseHelpers.HasNewCloudDatabaseAsync(chave));
    }
}
