using System.Diagnostics;
using System.Net.Sockets;

namespace SelriVik.Tests;

/// <summary>
/// Starts stubs/CrmApi on 127.0.0.1:5104 with its own data folder and points CYREREN_CRM_API at it.
/// </summary>
public sealed class CrmApiFixture : IDisposable
{
    public const string Origem = "http://127.0.0.1:5104";
    public string DataFolder { get; } = Directory.CreateTempSubdirectory("selrivik-crm-").FullName;
    readonly Process _server;

    public CrmApiFixture()
    {
        Environment.SetEnvironmentVariable("CYREREN_CRM_API", Origem);
        // bin/<Configuration>/net10.0 of this project gives the stand-in's build folder.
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
            try { using var c = new TcpClient("127.0.0.1", 5104); return; }
            catch (SocketException) { Thread.Sleep(100); }
        }
        throw new Exception("stubs/CrmApi did not start");
    }

    public void Dispose()
    {
        _server.Kill();
        _server.WaitForExit();
        Directory.Delete(DataFolder, true);
    }
}
