using System.Data.SQLite;
using System.Diagnostics;
using System.Net.Sockets;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cyreren.Core.Tests;

/// <summary>
/// AppData in a temporary HOME and the company API at 127.0.0.1:5101, set before 007 reads either.
/// </summary>
static class Ambiente
{
    public const string Origem = "http://127.0.0.1:5101";
    public static readonly string Home = Path.Combine(Path.GetTempPath(), "cyreren-core-tests-" + Guid.NewGuid().ToString("N"));

    static Ambiente()
    {
        Directory.CreateDirectory(Home);
        Environment.SetEnvironmentVariable("HOME", Home);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, ".config"));
        Environment.SetEnvironmentVariable("CYREREN_CRM_API", Origem);
    }

    public static void Preparar() { }

    public static string Banco(string sql)
    {
        var caminho = Path.Combine(Home, Guid.NewGuid() + ".db");
        using var conexao = new SQLiteConnection("Data Source=" + caminho);
        conexao.Open();
        using var comando = new SQLiteCommand(sql, conexao);
        comando.ExecuteNonQuery();
        return caminho;
    }

    public static string RaizRepositorio()
    {
        var pasta = new DirectoryInfo(AppContext.BaseDirectory);
        while (pasta != null && !File.Exists(Path.Combine(pasta.FullName, "Cyreren.sln")))
            pasta = pasta.Parent;
        return pasta!.FullName;
    }
}

/// <summary>
/// The stand-in company API (stubs/CrmApi, built with the solution) on port 5101, with its data under Dados.
/// </summary>
sealed class ServidorCrm : IDisposable
{
    readonly Process _processo;
    public string Dados { get; } = Path.Combine(Ambiente.Home, "crmapi-" + Guid.NewGuid().ToString("N"));

    public ServidorCrm()
    {
        Ambiente.Preparar();
        var dll = Path.Combine(Ambiente.RaizRepositorio(), "stubs", "CrmApi", "bin", "Debug", "net10.0", "CrmApi.dll");
        Directory.CreateDirectory(Dados);
        _processo = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" --urls {Ambiente.Origem} --data \"{Dados}\"")
        {
            UseShellExecute = false,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
        })!;
        _processo.OutputDataReceived += (_, _) => { };
        _processo.ErrorDataReceived += (_, _) => { };
        _processo.BeginOutputReadLine();
        _processo.BeginErrorReadLine();
        for (var i = 0; i < 300; i++)
        {
            try
            {
                using var tcp = new TcpClient();
                tcp.Connect("127.0.0.1", 5101);
                return;
            }
            catch (SocketException) when (!_processo.HasExited)
            {
                Thread.Sleep(100);
            }
        }
        throw new Exception("stubs/CrmApi did not start");
    }

    public void Cliente(string chave, string json)
    {
        Directory.CreateDirectory(Path.Combine(Dados, "clientes", chave));
        File.WriteAllText(Path.Combine(Dados, "clientes", chave, "cliente.json"), json);
    }

    public void Dispose()
    {
        _processo.Kill();
        _processo.WaitForExit();
        _processo.Dispose();
    }
}
