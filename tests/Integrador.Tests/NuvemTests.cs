using System.Data.SQLite;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using Azure.Storage.Blobs;
using Cyreren.Core.Helpers;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Services;
using Dapper;
using static Integrador.Tests.Vendas;

namespace Integrador.Tests;

/// <summary>
/// The cloud upload against Azurite (npm; `azurite-blob` on PATH or in AZURITE_BLOB; .ci/run installs it),
/// started here on a free port with its well-known development account.
/// </summary>
[Collection("Integrador")]
public class NuvemTests(Ambiente ambiente)
{
    private const string Conta = "DefaultEndpointsProtocol=http;AccountName=devstoreaccount1;AccountKey=Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==;BlobEndpoint=http://127.0.0.1:{0}/devstoreaccount1;";

    [Fact]
    public async Task ImportacaoComCloud_SobeOBancoCompactadoComAChave()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var porta = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        using var azurite = Process.Start(new ProcessStartInfo(Environment.GetEnvironmentVariable("AZURITE_BLOB") ?? "azurite-blob",
            $"--blobHost 127.0.0.1 --blobPort {porta} --inMemoryPersistence --silent --skipApiVersionCheck") { UseShellExecute = false, RedirectStandardOutput = true })!;
        Environment.SetEnvironmentVariable("CYREREN_AZURE_STORAGE", string.Format(Conta, porta));
        try
        {
            for (var i = 0; i < 100 && !Escutando(porta); i++) Thread.Sleep(100);
            // The code does not create its container; the README's start step does.
            var container = new BlobContainerClient(string.Format(Conta, porta), "bancos-integrador");
            await container.CreateAsync();

            var banco = NovoBanco(ambiente.Pasta);
            string[] args = ["importar-arquivo", "-banco", banco, "-vendas", Escreve(ambiente.Pasta, "csv", Marco()), "-cloud"];
            var p = ParametersServices.GetParametrosImportacaoArquivo(args);
            var opcoes = Opcoes();
            opcoes.EnviarParaANuvem = p.Cloud;
            var resultado = await Importa(FonteDadosFactory.GetFonteDadosFromParametros(args), p.Banco, opcoes);

            // The import encrypted the file with the licence's password and enabled security (the
            // customer has an administrator password): the upload passes its validation and stops at
            // the customer ID asked by licence (the stand-in refuses), so nothing is sent.
            using (var semSenha = new SQLiteConnection($"Data Source={banco};Version=3;"))
                Assert.Contains("file is not a database", Assert.Throws<SQLiteException>(() => semSenha.ExecuteScalar("SELECT COUNT(*) FROM Venda")).Message);
            Assert.Equal(3, Valor<int>(banco, "SELECT COUNT(*) FROM VendaProduto"));
            Assert.True(Valor<bool>(banco, "SELECT Seguranca_Habilitada FROM X_Seguranca"));
            var erro = await Assert.ThrowsAsync<Exception>(() => CloudUploadServices.SendDatabaseAsync(banco, Ambiente.Chave));
            Assert.Equal("Não foi possível validar a licença. Tenta novamente mais tarde.", erro.Message);
            Assert.Equal(eSincronizacaoBanco.Falha, resultado.Cloud);
            Assert.Empty(container.GetBlobs());

            // Behind those checks: the steps UploadLocalFileAsync joins, under the customer's ID (7).
            var zip = await (Task<string>)Passo("CompactDatabaseWithPassword").Invoke(null, [banco, Ambiente.Chave])!;
            await (Task)Passo("UploadZipFileToCloudAsync").Invoke(null, [zip, "7_v2"])!;

            var baixado = Path.Combine(ambiente.Pasta, "7_v2.zip");
            await container.GetBlobClient("7_v2").DownloadToAsync(baixado);
            var lzma = Path.Combine(ambiente.Pasta, "7_v2.7z");
            var copia = Path.Combine(ambiente.Pasta, "7_v2.db");
            Assert.ThrowsAny<Exception>(() => CompactHelpers.DescompactZipFile(baixado, lzma, "outra-chave"));
            CompactHelpers.DescompactZipFile(baixado, lzma, Ambiente.Chave);
            CompactHelpers.DescompactLZMAFile(lzma, copia);
            Assert.Equal(File.ReadAllBytes(banco), File.ReadAllBytes(copia));
        }
        finally
        {
            Environment.SetEnvironmentVariable("CYREREN_AZURE_STORAGE", null);
            azurite.Kill(true);
            azurite.WaitForExit();
        }
    }

    private static MethodInfo Passo(string nome) => typeof(CloudUploadServices).GetMethod(nome, BindingFlags.NonPublic | BindingFlags.Static)!;

    private static bool Escutando(int porta)
    {
        try { using var c = new TcpClient("127.0.0.1", porta); return true; } catch (SocketException) { return false; }
    }
}
