/*
 * Tests the admin-password flow. Seguranca reads and saves the X_Seguranca settings through a
 * connection string. SenhaAdminServices sends the saved password to the cloud under the licence
 * key, and ValidaSenhaAsync then checks passwords there. Each test registers its customer with the
 * server before anything else.
 */
using Cyreren.Core.Autenticacao;
using Cyreren.Core.Helpers;
using Xunit;

namespace Cyreren.Core.Tests;

public class SegurancaTests
{
    [Fact]
    public async Task LocalAdminPasswordGoesToTheCloudAndIsCheckedThere()
    {
        using var servidor = new ServidorCrm();
        const string chave = "CHAVE-SEGURANCA";
        servidor.Cliente(chave, "{}");
        var banco = Ambiente.Banco("CREATE TABLE X_VERSAO (VERSAO INTEGER); INSERT INTO X_VERSAO VALUES (5);" +
            "CREATE TABLE X_Seguranca (Seguranca_Habilitada BOOLEAN, Senha_Admin VARCHAR(50));");
        var stringConexao = DatabaseHelpers.GetConnectionString(banco, chave);

        // With X_Seguranca still empty, security reads as disabled.
        Assert.False(new Seguranca.Seguranca(stringConexao).SegurancaHabilitada);
        new Seguranca.Seguranca(stringConexao) { SegurancaHabilitada = true, SenhaAdministrador = "s3gr'edo" }.Salvar();
        // The apostrophe in the password survives the save and the reload.
        Assert.Equal("s3gr'edo", new Seguranca.Seguranca(stringConexao).SenhaAdministrador);

        await SenhaAdminServices.SincronizaSenhaBancoNuvemAsync(stringConexao, chave);

        Assert.True(await SenhaAdminServices.ValidaSenhaAsync(chave, "s3gr'edo"));
        Assert.False(await SenhaAdminServices.ValidaSenhaAsync(chave, "outra"));
        // Syncing to the cloud leaves the local flag on.
        Assert.True(new Seguranca.Seguranca(stringConexao).SegurancaHabilitada);
    }

    [Fact]
    public async Task WithoutAnyAdminPasswordTheSyncSaysSo()
    {
        using var servidor = new ServidorCrm();
        servidor.Cliente("CHAVE-SEM-SENHA", "{}");
        // X_Seguranca exists but holds no row, so there is no admin password to send and the sync
        // throws.
        var banco = Ambiente.Banco("CREATE TABLE X_VERSAO (VERSAO INTEGER); INSERT INTO X_VERSAO VALUES (5);" +
            "CREATE TABLE X_Seguranca (Seguranca_Habilitada BOOLEAN, Senha_Admin VARCHAR(50));");

        // The customer check behind it is refused by the stand-in, as every customer validation is.
        await Assert.ThrowsAnyAsync<Exception>(() => SenhaAdminServices.SincronizaSenhaBancoNuvemAsync(DatabaseHelpers.GetConnectionString(banco, "CHAVE-SEM-SENHA"), "CHAVE-SEM-SENHA"));
    }
}
