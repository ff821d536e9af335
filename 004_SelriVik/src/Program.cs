/*
 * Runs one update pass in a fixed order: set up logging, remove an older install, make sure both
 * scheduled tasks exist, decide from recent usage whether to continue, find the licence key, check
 * it against the CRM API and download a newer database if one is offered. Every step logs its
 * start and end through the shared Serilog logger. Cleanup and scheduling failures are only
 * logged. A usage skip ends quietly with exit code 0, and any other failure sets exit code 1.
 */
using Cyreren.Core.Helpers;
using SelriVik.Models;
using SelriVik.Services;
using Serilog;
using System.Diagnostics;

namespace SelriVik;

internal partial class Program
{
    static void Main()
    {
        // Runs outside the try block, before the logger exists.
        SQLiteWrapper.SQLiteNativo.Configura();
        try
        {
            StartLog();
            WelcomeMessage();
            DeleteAbsoleteVersion();
            CreateSchedulersTasks();
            ValidateRecentUsage();

            var clientId = GetLicenceKey();

            // Wait() blocks the synchronous Main. A failure arrives wrapped in an
            // AggregateException, which the general catch handles by setting exit code 1.
            ValidateCustomerLicenceAsync(clientId).Wait();
            DownloadNewDatabaseAsync(clientId).Wait();

            // Reached only after the licence check and the download step both succeed, including
            // when no new database was found. The stored time therefore marks the last completed
            // check and drives the next DeveImportar decision.
            SalvaDataImportacao();
            Log.Information("[SelriVik]: Finalizado");
        }
        catch (SistemaSemUsoException)
        {
            Log.Warning("[SelriVik]: Sistema sem uso recente. Atualização interrompida.");
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[SelriVik]: Não foi possível fazer o download do banco de dados.");
            Environment.ExitCode = 1;
        }
        finally
        {
            Log.Information("[SelriVik]: Finalizado");
        }
    }

    private static void StartLog()
    {
        // Logs go beside settings.json in the cloud-database folder. With monthly rolling, Serilog
        // adds the period to the file name and keeps the 31 newest files.
        var logFilePath = Path.Combine(PastasPadrao.GetPastaCloudDatabase(), "logs", "log_.txt");

        Log.Logger = new LoggerConfiguration()
            .WriteTo.File(
                logFilePath,
                rollingInterval: RollingInterval.Month,
                retainedFileCountLimit: 31,
                outputTemplate: "{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {Message:lj}{NewLine}{Exception}"
            )
            .CreateLogger();

        Log.Information("\n\n--------------------------------------------------");
        Log.Information("[SelriVik]: Iniciado");
    }

    static void WelcomeMessage()
    {
        var cloudVersion = typeof(Program).Assembly.GetName().Version!.ToString();

        Console.WriteLine($"Cyreren Cloud, versão {cloudVersion}\n");
    }

    /// <summary>
    /// Removes an older install: its folder under AppData and its Startup-folder shortcut. Errors
    /// are printed and logged but never stop the run.
    /// </summary>
    private static void DeleteAbsoleteVersion()
    {
        Log.Information("[Exclui versão obsoleta]: Iniciando");
        try
        {
            DeletePath();

            DeleteFromWindowsStartup();

            Log.Information("[Exclui versão obsoleta]: Concluído com sucesso");
        }
        catch (Exception ex)
        {
            Console.WriteLine($"Erro ao excluir versão antiga do SelriVik: {ex.Message}");
            Log.Error(ex, "[Exclui versão obsoleta]: Erro");
        }
        finally
        {
            Log.Information("[Exclui versão obsoleta]: Finalizado");
        }

        static void DeletePath()
        {
            var oldCloudPath = GetCloudPath();
            if (Directory.Exists(oldCloudPath))
            {
                // The recursive flag deletes the folder together with all of its contents.
                Directory.Delete(oldCloudPath, true);
                Log.Information("[Exclui pasta antiga]: Pasta do antigo Database Cloud excluída em {oldCloudPath}", oldCloudPath);
            }
        }

        static void DeleteFromWindowsStartup()
        {
            var shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "SelriVik.exe.url");

            if (File.Exists(shortcutPath))
            {
                File.Delete(shortcutPath);
                Log.Information("Atalho para iniciar o antigo Database Cloud excluído em {shortcutPath}", shortcutPath);
            }
        }

        static string GetCloudPath()
        {
            var appdataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            return Path.Combine(appdataPath, "Cyreren", "Cloud-Download");
        }
    }

    /// <summary>
    /// Both checks run on every launch. A task is registered only when FindTask does not see it, so
    /// repeated runs leave existing tasks untouched.
    /// </summary>
    private static void CreateSchedulersTasks()
    {
        Log.Information("[Cria agendamento]: Iniciando");
        try
        {
            // The registration methods catch their own errors, so this catch mainly sees failures
            // from the FindTask checks. A throw from the first check skips the second.
            CreateStartupTask();
            CreateRecurrentTask();

            Log.Information("[Cria agendamento]: Concluído com sucesso");
        }
        catch (Exception ex)
        {
            Console.WriteLine($"Erro ao criar as tarefas automáticas do Windows: {ex.Message}");
            Log.Error(ex, "[Cria agendamento]: Erro");
        }
        finally
        {
            Log.Information("[Cria agendamento]: Finalizado");
        }

        static void CreateStartupTask()
        {
            if (IsStartupTaskCreated() == false)
            {
                CreateStartupTaskScheduler();
            }
        }

        static void CreateRecurrentTask()
        {
            bool recurrentTaskExists = IsRecurrentTaskCreated();
            if (recurrentTaskExists == false)
            {
                CreateRecurrentTaskScheduler();
            }
        }
    }

    /// <summary>
    /// Throws SistemaSemUsoException when the products have not been used recently enough, relative
    /// to the last stored import time, to justify another import.
    /// </summary>
    private static void ValidateRecentUsage()
    {
        var usoUltimoAcesso = UtilityServices.GetUltimoAcessoAoSistema();
        // If none of the product folders holds a file, the last access is DateTime.MinValue,
        // which counts as no recent use.
        double diasSemUsar = (DateTime.Now - usoUltimoAcesso).TotalDays;

        // Returns null only when reading or parsing settings.json throws. A missing file yields
        // DateTime.MinValue, which makes horasSemImportar very large.
        var ultimaImportacaoOptional = SettingsServices.GetUltimaImportacao();
        if (!ultimaImportacaoOptional.HasValue)
        {
            /// Primeira importação. Segue.
            return;
        }
        var horasSemImportar = (DateTime.Now - ultimaImportacaoOptional.Value).TotalHours;

        if (!DeveImportar(diasSemUsar, horasSemImportar))
        {
            throw new SistemaSemUsoException();
        }
    }

    /// <summary>
    /// Each tier pairs a maximum idle time with a minimum gap since the last import. For example,
    /// 1.5 days idle with 5 hours since the last import passes the second tier. With 2.5 days idle
    /// and 8 hours, the 12-hour tier fails, so the result is false. At 7 or more idle days, no tier
    /// passes.
    /// </summary>
    private static bool DeveImportar(double diasSemUsar, double horasSemImportar)
    {
        if (diasSemUsar < 1)
        {
            /// Sistema embalado (menos de 24 horas)
            return true;
        }

        if (diasSemUsar < 2 && horasSemImportar >= 4)
        {
            /// Menos de 48 horas, pelo menos 4 horas sem importar
            return true;
        }

        if (diasSemUsar < 3 && horasSemImportar >= 12)
        {
            /// Menos de 3 dias, pelo menos 12 horas sem importar
            return true;
        }

        if (diasSemUsar < 7 && horasSemImportar >= 24)
        {
            /// Menos de uma semana, pelo menos 24 horas sem importar
            return true;
        }

        return false;
    }

    /// <summary>
    /// Both scheduled tasks run this path, and existing tasks are never re-registered, so moving
    /// the executable leaves them pointing at the old location.
    /// </summary>
    private static string GetCurrentAssemblyPath()
    {
        return Process.GetCurrentProcess().MainModule.FileName;
    }

    /// <summary>
    /// Only Inativo is rejected. Ativo and Implantacao both pass and print the company name.
    /// </summary>
    private static async Task ValidateCustomerLicenceAsync(string licenceKey)
    {
        try
        {
            Log.Information("[Valida licença]: Iniciando");

            // GetCustomer already throws on a blank key, on a 404 and on any other status besides
            // 200.
            var customer = await CrmApi.GetCustomer(licenceKey);

            /// Esse caso, o response HTTP 404 já resulta em exceção, mas deixo aqui por segurança
            if (customer == null)
            {
                Log.Warning("[Valida licença]: Nenhum cliente encontrado para a licenca {licenceKey}", licenceKey);
                throw new Exception("Não foi possível encontrar o cliente para a licença");
            }

            if (customer.Status == eStatusCliente.Inativo)
            {
                Log.Warning("[Valida licença]: Licença {licenceKey} inativa", licenceKey);
                throw new Exception("Licença inativa");
            }

            Log.Information("[Valida licença]: Licença válida");

            Console.WriteLine($"Cyreren licenciado para {customer.RazaoSocial}");
        }
        catch (Exception)
        {
            throw;
        }
        finally
        {
            Log.Information("[Valida licença]: Finalizado");
        }
    }

    /// <summary>
    /// Asks the helper whether a newer database exists for this key and downloads only in that
    /// case. Any error is logged with the key and rethrown, so Main sets exit code 1.
    /// </summary>
    private static async Task DownloadNewDatabaseAsync(string licenceKey)
    {
        Log.Information("[Download do banco]: Iniciando");

        try
        {
            bool hasNewCloudDatabase = await CloudDatabaseHelpers.HasNewCloudDatabaseAsync(licenceKey);
            if (hasNewCloudDatabase == false)
            {
                Log.Information("[Download do banco]: Nenhum banco novo encontrado");
                return;
            }

            Log.Information("[Download do banco]: Novo banco encontrado para download");
            Console.WriteLine("Novo banco disponível para download");

            await CloudDatabaseHelpers.DownloadDatabase(licenceKey);
            Log.Information("[Download do banco]: Novo banco baixado");
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Download do banco]: Erro ao baixar novo banco de dados para a licença {licenceKey}", licenceKey);
            throw;
        }
        finally
        {
            Log.Information("[Download do banco]: Finalizado");
        }
    }

    /// <summary>
    /// Reads the key from the Mapas product folder first, then from Análises. The file text is
    /// returned as read, without trimming. If neither file exists, this throws, which Main treats
    /// as a failure.
    /// </summary>
    private static string GetLicenceKey()
    {
        try
        {
            Log.Information("[Descobre licença]: Iniciando");

            var appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            var mapasPath = Path.Combine(appDataFolder, "Cyreren", "Mapas", "idCliente.lcs");
            var analisesPath = Path.Combine(appDataFolder, "Cyreren", "Análises", "idCliente.lcs");

            /// Tenta primeiro no Mapas
            if (File.Exists(mapasPath))
            {
                Log.Information("[Descobre licença]: Licença encontrada no Mapas");
                var key = File.ReadAllText(mapasPath);
                Log.Information($"[Descobre licença]: {key}");
                return key;
            }

            /// Se não achar, tenta no Análises
            if (File.Exists(analisesPath))
            {
                Log.Information("[Descobre licença]: Licença encontrada no Análises");
                var key = File.ReadAllText(analisesPath);
                Log.Information($"[Descobre licença]: {key}");
                return key;
            }

            Log.Warning("[Descobre licença]: Nenhuma licença de uso encontrada no computador");
            throw new Exception("Não foi encontrada uma licença de uso do Cyreren neste computador.\nAbra o Cyreren Análises ou Cyreren Mapas e configure uma licença de uso, e tente novamente.");
        }
        catch (Exception)
        {
            throw;
        }
        finally
        {
            Log.Information("[Descobre licença]: Finalizado");
        }
    }

    /// <summary>
    /// Rewrites settings.json with the current local time. This throws if an existing file cannot
    /// be parsed.
    /// </summary>
    private static void SalvaDataImportacao()
    {
        SettingsServices.SetUltimaImportacao(DateTime.Now);
    }
}
