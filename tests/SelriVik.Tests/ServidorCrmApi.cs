using System.Diagnostics;
using System.Net.Sockets;

namespace SelriVik.Tests;

/// <summary>
/// Starts stubs/CrmApi on 127.0.0.1:porta with its data under dataFolder and points CYREREN_CRM_API at it.
/// tests/Cyreren.Services.Tests links this file for its own fixture.
/// </summary>
public class ServidorCrmApi : IDisposable
{
    public string Origem { get; }
    public string DataFolder { get; }
    readonly Process _server;

    public ServidorCrmApi(int porta, string dataFolder)
    {
        Origem = $"http://127.0.0.1:{porta}";
        DataFolder = dataFolder;
        Environment.SetEnvironmentVariable("CYREREN_CRM_API", Origem);
        // bin/<Configuration>/net10.0 of the test project gives the stand-in's build folder.
        var baseDir = new DirectoryInfo(AppContext.BaseDirectory.TrimEnd('/'));
        var raiz = baseDir;
        while (!File.Exists(Path.Combine(raiz.FullName, "Cyreren.sln"))) raiz = raiz.Parent!;
        var dll = Path.Combine(raiz.FullName, "stubs", "CrmApi", "bin", baseDir.Parent!.Name, "net10.0", "CrmApi.dll");
        _server = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" --urls {Origem} --data \"{DataFolder}\"")
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
        })!;
        _server.BeginOutputReadLine();
        _server.BeginErrorReadLine();
        for (var i = 0; i < 100; i++)
        {
            try { using var c = new TcpClient("127.0.0.1", porta); return; }
            catch (SocketException) { Thread.Sleep(100); }
        }
        throw new Exception("stubs/CrmApi did not start");
    }

    public virtual void Dispose()
    {
        _server.Kill();
        _server.WaitForExit();
    }
}
