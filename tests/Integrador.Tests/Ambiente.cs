/*
 * Shared fixture of the Integrador suite. A temporary folder becomes HOME, the config root and the
 * temp folder, every API host variable points at a stub started as a dotnet process, and the stub
 * is seeded with one customer and two users. Once the stub answers, the program prepares its
 * preferences. Dispose kills the stub's process tree and deletes the folder.
 */
using System.Diagnostics;
using System.Net.Sockets;
using Cyreren.Integrador;
using Cyreren.Integrador.Services;

namespace Integrador.Tests;

/// <summary>
/// One run of the suite: a temporary AppData and temp folder, the company-API stand-in
/// (stubs/CrmApi) on port 5109 holding one customer with an administrator, and the default
/// import layout of a first opening.
/// </summary>
public sealed class Ambiente : IDisposable
{
    public const string Chave = "11111111-2222-3333-4444-555555555555";
    public const string Url = "http://127.0.0.1:5109";
    /// <summary>
    /// Created before the constructor body runs, so it sits under the real temp folder; everything
    /// after that is redirected inside it.
    /// </summary>
    public string Pasta { get; } = Directory.CreateTempSubdirectory("integrador-tests").FullName;
    public string DadosCrm => Path.Combine(Pasta, "crm");
    private readonly Process _crm;

    public Ambiente()
    {
        Environment.SetEnvironmentVariable("HOME", Pasta);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Pasta, "config"));
        // On Unix Path.GetTempPath reads TMPDIR, so temporary files written by the code under test
        // land inside Pasta.
        Environment.SetEnvironmentVariable("TMPDIR", Path.Combine(Pasta, "tmp") + "/");
        Directory.CreateDirectory(Path.Combine(Pasta, "tmp"));
        // The Integrador folder, as the installation leaves it.
        Directory.CreateDirectory(Path.Combine(Pasta, "config", "Cyreren", "Integrador"));
        foreach (var host in new[] { "CRM_API", "API_ONE", "API_TWO", "ONLINE_MAPS_API", "GOOGLE_MAPS" })
            Environment.SetEnvironmentVariable("CYREREN_" + host, Url);

        var cliente = Path.Combine(DadosCrm, "clientes", Chave);
        Directory.CreateDirectory(cliente);
        File.WriteAllText(Path.Combine(cliente, "cliente.json"), """{"ID":7,"RazaoSocial":"Cliente teste","SenhaAdministrador":"admin"}""");
        // User 2 is limited to the Matriz branch; the mobile upload test checks that this
        // permission set reaches the uploaded database.
        File.WriteAllText(Path.Combine(cliente, "usuarios.json"),
            """[{"ID":1,"Login":"adm@teste.example","Email":"adm@teste.example","Senha":"s","Nome":"Adm","Administrador":true,"Perfil":3,"Ativo":true},{"ID":2,"Login":"rep@teste.example","Email":"rep@teste.example","Senha":"s","Nome":"Rep","Administrador":false,"Perfil":1,"Ativo":true,"Permissoes":[[{"Tipo":1,"Valor":"Matriz"}]]}]""");

        // Five levels up from bin/Debug/net10.0 of this test project is the repository root.
        var raiz = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../.."));
        var dll = Path.Combine(raiz, "stubs/CrmApi/bin/Debug/net10.0/CrmApi.dll");
        _crm = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" --urls {Url} --data \"{DadosCrm}\"") { UseShellExecute = false, RedirectStandardOutput = true })!;
        try
        {
            // Waits up to about 10 seconds. It throws only if the stub has exited; a stub that is
            // still starting is not treated as an error.
            for (var i = 0; i < 100 && !Escutando(); i++) Thread.Sleep(100);
            if (_crm.HasExited) throw new InvalidOperationException("stubs/CrmApi did not start on " + Url);

            // What the program's start does: code pages for ExcelDataReader, preferences, layouts.
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);
            ExecucaoAutomatica.PreparaPreferencias();
        }
        catch
        {
            // xUnit never disposes a fixture whose constructor threw, so the stub is stopped here
            // before the exception is rethrown.
            Dispose();
            throw;
        }
    }

    private static bool Escutando()
    {
        try { using var c = new TcpClient("127.0.0.1", 5109); return true; } catch (SocketException) { return false; }
    }

    public void Dispose()
    {
        _crm.Kill(true);
        _crm.WaitForExit();
        try { Directory.Delete(Pasta, true); } catch (IOException) { }
    }
}

[CollectionDefinition("Integrador")]
public class ColecaoIntegrador : ICollectionFixture<Ambiente> { }
