/*
 * Runs private static methods of Program through reflection. Each test gets its own HOME,
 * XDG_CONFIG_HOME and TMPDIR under a new folder and talks to the stubs/CrmApi server that
 * CrmApiFixture starts for the class. PublicaBanco places a cloud database in the server's data
 * folder, packed with LZMA inside a password-protected zip, and the download test compares the
 * unpacked file with the original bytes. Other tests cover the settings file that records the
 * import date, the usage tiers that decide whether to import, and a full process run whose licence
 * is refused.
 */
using System.Diagnostics;
using System.Reflection;
using System.Text.Json;
using Cyreren.Core.Helpers;
using Ionic.Zip;
using SelriVik.Models;
using Xunit;

namespace SelriVik.Tests;

/// <summary>
/// The program's steps behind the licence check (which the stand-in always refuses), each with its
/// own AppData and temp folders, against stubs/CrmApi.
/// </summary>
public class ProgramTests : IClassFixture<CrmApiFixture>, IDisposable
{
    readonly CrmApiFixture _crm;
    /// <summary>
    /// This is read once, before any constructor changes TMPDIR, so every test's home lands under
    /// the machine's real temp folder and not inside an earlier test's home.
    /// </summary>
    static readonly string TempOriginal = Path.GetTempPath();
    readonly string _home = Directory.CreateDirectory(Path.Combine(TempOriginal, "selrivik-home-" + Guid.NewGuid().ToString("N"))).FullName;
    readonly string _key = "CHAVE-" + Guid.NewGuid().ToString("N");
    readonly byte[] _banco = Enumerable.Range(0, 20000).Select(i => (byte)(i * 7 % 251)).ToArray();

    public ProgramTests(CrmApiFixture crm)
    {
        _crm = crm;
        Environment.SetEnvironmentVariable("HOME", _home);
        // AppData (XDG_CONFIG_HOME) counts only when the folder exists, as a user's ~/.config does.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(Path.Combine(_home, ".config")).FullName);
        Environment.SetEnvironmentVariable("TMPDIR", Path.Combine(_home, "tmp") + "/");
        Directory.CreateDirectory(Path.Combine(_home, "tmp"));
    }

    public void Dispose() => Directory.Delete(_home, true);

    static object? Call(string metodo, params object[] args)
    {
        try
        {
            // Only non-public static methods are looked up; an unknown name makes GetMethod return
            // null, and the call then fails with NullReferenceException.
            return typeof(Program).GetMethod(metodo, BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, args);
        }
        catch (TargetInvocationException ex)
        {
            // Rethrowing the inner exception lets Assert.Throws see the method's own type, such as
            // SistemaSemUsoException, instead of TargetInvocationException.
            throw ex.InnerException!;
        }
    }

    /// <summary>The customer's cloud database on the stand-in, packed as 001 uploads it: LZMA, then a zip with the licence key as password.</summary>
    async Task<string> PublicaBanco()
    {
        var pasta = Directory.CreateDirectory(Path.Combine(_crm.DataFolder, "clientes", _key)).FullName;
        var origem = Path.Combine(_home, "Database.db");
        File.WriteAllBytes(origem, _banco);
        var lzma = await CompactHelpers.CompactLZMAFile(origem, _home);
        var zipPath = Path.Combine(pasta, "database.zip");
        // CompressionLevel None stores the LZMA file as it is, and the licence key set as Password
        // encrypts the entry.
        using (var zip = new ZipFile { Password = _key, CompressionLevel = Ionic.Zlib.CompressionLevel.None })
        {
            zip.AddFile(lzma, "");
            zip.Save(zipPath);
        }
        return zipPath;
    }

    static string BancoLocal => Path.Combine(PastasPadrao.GetPastaCloudDatabase(), "Database.db");

    [Fact]
    public async Task DownloadsAndUnpacksTheNewCloudDatabaseAndAgainOnlyWhenTheServerHasANewerOne()
    {
        var zip = await PublicaBanco();
        await (Task)Call("DownloadNewDatabaseAsync", _key)!;
        Assert.Equal(_banco, File.ReadAllBytes(BancoLocal));
        Assert.Equal(_key, CloudDatabaseConfig.GetCloudDatabaseConfig().licenceKey);
        File.WriteAllText(BancoLocal, "local");

        await (Task)Call("DownloadNewDatabaseAsync", _key)!;
        Assert.Equal("local", File.ReadAllText(BancoLocal));

        // Moving the zip's modification time forward makes the server copy newer than the local
        // one, so this third call must download again.
        File.SetLastWriteTimeUtc(zip, DateTime.UtcNow.AddMinutes(5));
        await (Task)Call("DownloadNewDatabaseAsync", _key)!;
        Assert.Equal(_banco, File.ReadAllBytes(BancoLocal));
    }

    [Fact]
    public void SettingsJsonHoldsTheImportDateThatTheUsageCheckReads()
    {
        var uso = Path.Combine(Directory.CreateDirectory(PastasPadrao.GetPastaAnalises()).FullName, "uso.log");
        File.WriteAllText(uso, "");
        File.SetLastWriteTime(uso, DateTime.Now.AddDays(-2.5));
        Directory.CreateDirectory(PastasPadrao.GetPastaCloudDatabase());

        Call("SalvaDataImportacao");
        var settings = JsonSerializer.Deserialize<Settings>(File.ReadAllText(Path.Combine(PastasPadrao.GetPastaCloudDatabase(), "settings.json")))!;
        Assert.InRange(settings.DataUltimaImportacao, DateTime.Now.AddMinutes(-1), DateTime.Now);
        // With 2.5 days without use and an import just saved, the 12-hour tier is not reached, so
        // the check throws; setting the import 13 hours back in the next step reaches it, and the
        // check passes.
        Assert.Throws<SistemaSemUsoException>(() => Call("ValidateRecentUsage"));

        Services.SettingsServices.SetUltimaImportacao(DateTime.Now.AddHours(-13));
        Call("ValidateRecentUsage");
    }

    [Fact]
    public void WithoutAnyUsageFileTheRunStopsForLackOfRecentUse()
    {
        Assert.False(Directory.Exists(PastasPadrao.GetPastaAnalises()));

        Assert.Throws<SistemaSemUsoException>(() => Call("ValidateRecentUsage"));
    }

    [Theory]
    [InlineData(0.5, 0, true)]
    [InlineData(1.5, 3.9, false)]
    [InlineData(1.5, 4, true)]
    [InlineData(2.5, 11.9, false)]
    [InlineData(2.5, 12, true)]
    [InlineData(6, 23.9, false)]
    [InlineData(6, 24, true)]
    [InlineData(7, 1000, false)]
    public void UsageTiersDecideWhetherToImport(double diasSemUsar, double horasSemImportar, bool esperado)
    {
        Assert.Equal(esperado, (bool)Call("DeveImportar", diasSemUsar, horasSemImportar)!);
    }

    [Fact]
    public async Task RefusedLicenceStopsTheRunWithFailureAndNothingIsDownloaded()
    {
        await PublicaBanco();
        var pastaAnalises = Directory.CreateDirectory(PastasPadrao.GetPastaAnalises()).FullName;
        File.WriteAllText(Path.Combine(pastaAnalises, "idCliente.lcs"), _key);

        // The built program runs as a separate process, which inherits this test's HOME,
        // XDG_CONFIG_HOME, TMPDIR and CYREREN_CRM_API.
        var info = new ProcessStartInfo("dotnet", $"\"{Path.Combine(AppContext.BaseDirectory, "SelriVik.dll")}\"") { RedirectStandardOutput = true };
        using var processo = Process.Start(info)!;
        var saida = await processo.StandardOutput.ReadToEndAsync();
        await processo.WaitForExitAsync();

        Assert.Equal(1, processo.ExitCode);
        Assert.DoesNotContain("licenciado", saida);
        Assert.False(File.Exists(BancoLocal));
        var log = File.ReadAllText(Directory.GetFiles(Path.Combine(PastasPadrao.GetPastaCloudDatabase(), "logs")).Single());
        Assert.Contains("Não foi possível validar a licença", log);
    }
}
