using System.Data.SQLite;
using Cyreren.Services.Licenciamento;
using SelriVik.Tests;
using SharpCompress.Compressors.LZMA;
using Xunit;

// The stand-in's fixture points TMPDIR and XDG_CONFIG_HOME at its own folder while its tests run.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cyreren.Services.Tests;

/// <summary>
/// The stand-in on 127.0.0.1:5102 (data under Pasta/crm), with a private AppData (XDG_CONFIG_HOME) and
/// temporary folder (TMPDIR) for the programs.
/// </summary>
public sealed class CrmApiFixture : ServidorCrmApi
{
    public string Pasta { get; }
    readonly string? _configAnterior = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
    readonly string? _tempAnterior = Environment.GetEnvironmentVariable("TMPDIR");

    public CrmApiFixture() : this(Directory.CreateTempSubdirectory("services-crm-").FullName)
    {
    }

    CrmApiFixture(string pasta) : base(5102, Path.Combine(pasta, "crm"))
    {
        Pasta = pasta;
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(Path.Combine(Pasta, "config")).FullName);
        Environment.SetEnvironmentVariable("TMPDIR", Directory.CreateDirectory(Path.Combine(Pasta, "tmp")).FullName);
    }

    public override void Dispose()
    {
        base.Dispose();
        // The other test classes run after this one (no parallel runs) and use the usual folders again.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _configAnterior);
        Environment.SetEnvironmentVariable("TMPDIR", _tempAnterior);
        SQLiteConnection.ClearAllPools();
        Directory.Delete(Pasta, true);
    }
}

/// <summary>
/// The company API as the services call it, against the stand-in: the cloud database download and
/// the licence answer.
/// </summary>
public class CrmApiTests : IClassFixture<CrmApiFixture>
{
    readonly CrmApiFixture _crm;

    public CrmApiTests(CrmApiFixture crm)
    {
        _crm = crm;
    }

    [Fact]
    public async Task DownloadDatabase_BaixaDescompactaEGuardaAData()
    {
        const string chave = "CHAVE-NUVEM-1";
        // The customer's upload: an SQLite file packed with LZMA (5 property bytes, 8-byte length,
        // data) inside a zip whose password is the licence key.
        var pastaCliente = Directory.CreateDirectory(Path.Combine(_crm.DataFolder, "clientes", chave)).FullName;
        var banco = Path.Combine(_crm.Pasta, "Database.db");
        using (var conexao = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = banco }.ToString()))
        {
            conexao.Open();
            using var comando = conexao.CreateCommand();
            comando.CommandText = "CREATE TABLE X_VERSAO (Versao INTEGER); INSERT INTO X_VERSAO VALUES (5);";
            comando.ExecuteNonQuery();
        }
        SQLiteConnection.ClearAllPools();
        var original = File.ReadAllBytes(banco);
        var lzma = Path.Combine(_crm.Pasta, "Database.db.7z");
        using (var saida = File.Create(lzma))
        {
            var dados = new MemoryStream();
            byte[] propriedades;
            using (var codificador = new LzmaStream(new LzmaEncoderProperties(false), false, dados))
            {
                propriedades = codificador.Properties;
                codificador.Write(original, 0, original.Length);
            }
            saida.Write(propriedades);
            saida.Write(BitConverter.GetBytes((long)original.Length));
            saida.Write(dados.ToArray());
        }
        var zip = Path.Combine(pastaCliente, "database.zip");
        using (var arquivo = new Ionic.Zip.ZipFile { Password = chave })
        {
            arquivo.AddFile(lzma, "");
            arquivo.Save(zip);
        }
        File.SetLastWriteTimeUtc(zip, new DateTime(2024, 5, 10, 12, 0, 0, DateTimeKind.Utc));

        Assert.True(await CloudDatabaseServices.HasNewCloudDatabaseAsync(chave));
        var caminho = await CloudDatabaseServices.DownloadDatabase(chave);

        Assert.Equal(CloudDatabaseServices.GetCloudDatabasePath(), caminho);
        Assert.Equal(original, File.ReadAllBytes(caminho));
        Assert.Equal(Data.eStatusBancoCompleto.Valido, DatabaseServices.ValidaBancoCompleto(caminho, chave));
        // The server's date is remembered, so the same file is not fetched again; a newer one is.
        Assert.False(await CloudDatabaseServices.HasNewCloudDatabaseAsync(chave));
        File.SetLastWriteTimeUtc(zip, new DateTime(2024, 5, 11, 12, 0, 0, DateTimeKind.Utc));
        Assert.True(await CloudDatabaseServices.HasNewCloudDatabaseAsync(chave));

        // A licence without a cloud database has nothing to download.
        Assert.False(await CloudDatabaseServices.HasCloudDatabaseAsync("CHAVE-SEM-NUVEM"));
    }

    [Fact]
    public async Task Licenca_ServidorRecusa()
    {
        var licenca = await Licenca.GetLicencaOnlineAsync("CHAVE-NUVEM-1", eSistema.Mapas);

        Assert.Equal(eStatusLicenca.Invalida, licenca.StatusLicenca);
        Assert.Equal("CHAVE-NUVEM-1", licenca.Chave);
    }
}
