/*
 * Points the app's data folders and company API address at throwaway local values, and gives tests
 * a local API server, scratch SQLite files and the repository root. The static constructor creates
 * the temporary HOME and sets HOME, XDG_CONFIG_HOME and CYREREN_CRM_API, so it must run before the
 * code under test reads them. Preparar has an empty body; any first touch of Ambiente runs the
 * constructor. ServidorCrm takes the cross-process lock from Porta before it starts the server
 * process, and it releases that lock whether startup fails or the server is disposed.
 */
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
    /// <summary>
    /// A fresh GUID per run, so runs never share AppData or database files.
    /// </summary>
    public static readonly string Home = Path.Combine(Path.GetTempPath(), "cyreren-core-tests-" + Guid.NewGuid().ToString("N"));

    static Ambiente()
    {
        Directory.CreateDirectory(Home);
        Environment.SetEnvironmentVariable("HOME", Home);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, ".config"));
        Environment.SetEnvironmentVariable("CYREREN_CRM_API", Origem);
    }

    /// <summary>
    /// Calling this runs the static constructor.
    /// </summary>
    public static void Preparar() { }

    /// <summary>
    /// Port 5101 for one test at a time, across the net10.0 and net48 runs that dotnet test starts together.
    /// </summary>
    public static IDisposable Porta()
    {
        var marca = Path.Combine(Path.GetTempPath(), "cyreren-core-tests-5101.lock");
        // Each retry waits 100 ms. When the 1201st attempt fails, the filter no longer matches and
        // the IOException reaches the caller, which is roughly two minutes of waiting.
        for (var i = 0; ; i++)
        {
            try
            {
                // FileMode.CreateNew fails if the file exists, so only one process can hold the
                // lock.
                return new Marca(marca, new FileStream(marca, FileMode.CreateNew, FileAccess.Write, FileShare.None));
            }
            catch (IOException) when (i < 1200)
            {
                // A lock file older than one minute is treated as left behind by a crashed run and
                // is removed so the next attempt can take it.
                if (File.Exists(marca) && File.GetLastWriteTimeUtc(marca) < DateTime.UtcNow.AddMinutes(-1))
                    File.Delete(marca);
                Thread.Sleep(100);
            }
        }
    }

    sealed class Marca(string caminho, FileStream arquivo) : IDisposable
    {
        public void Dispose()
        {
            arquivo.Dispose();
            // Deleting the file is what frees the port for the other test run.
            File.Delete(caminho);
        }
    }

    public static string Banco(string sql)
    {
        // Each call makes a new unencrypted file under Home.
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
        // Assumes Cyreren.sln sits in an ancestor of the test output folder.
        return pasta!.FullName;
    }
}

/// <summary>
/// The stand-in company API (stubs/CrmApi, built with the solution) on port 5101, with its data under Dados.
/// </summary>
sealed class ServidorCrm : IDisposable
{
    readonly Process _processo;
    /// <summary>
    /// The field initializer takes the port lock before the constructor body starts the process.
    /// </summary>
    readonly IDisposable _porta = Ambiente.Porta();
    readonly System.Text.StringBuilder _saida = new();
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
        // The output events fire on other threads, so appends are locked.
        _processo.OutputDataReceived += (_, e) => { lock (_saida) _saida.AppendLine(e.Data); };
        _processo.ErrorDataReceived += (_, e) => { lock (_saida) _saida.AppendLine(e.Data); };
        _processo.BeginOutputReadLine();
        _processo.BeginErrorReadLine();
        // Polls for up to 300 × 100 ms, about 30 seconds. It returns as soon as a TCP connect
        // succeeds and stops early if the process exits.
        for (var i = 0; i < 300 && !_processo.HasExited; i++)
        {
            try
            {
                using var tcp = new TcpClient();
                tcp.Connect("127.0.0.1", 5101);
                return;
            }
            catch (SocketException)
            {
                Thread.Sleep(100);
            }
        }
        if (!_processo.HasExited)
            _processo.Kill();
        // A throwing constructor is never disposed, so the lock must be released here.
        _porta.Dispose();
        throw new Exception("stubs/CrmApi did not start: " + _saida);
    }

    public void Cliente(string chave, string json)
    {
        // Writes the client's JSON to Dados/clientes/chave/cliente.json, inside the folder the
        // process was given with --data.
        Directory.CreateDirectory(Path.Combine(Dados, "clientes", chave));
        File.WriteAllText(Path.Combine(Dados, "clientes", chave, "cliente.json"), json);
    }

    public void Dispose()
    {
        try
        {
            // A server that died during the test fails it, and the captured output goes into the
            // message. The finally block still frees the port.
            if (_processo.HasExited)
                throw new Exception("stubs/CrmApi stopped: " + _saida);
            _processo.Kill();
            _processo.WaitForExit();
        }
        finally
        {
            _processo.Dispose();
            _porta.Dispose();
        }
    }
}
