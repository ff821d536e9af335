/*
 * Registers a hidden Windows scheduled task that runs this executable whenever the current user
 * logs on, and checks by name whether it exists. Like the recurrent task, it is created only when
 * absent, and failures are logged, not thrown.
 */
using Microsoft.Win32.TaskScheduler;
using SelriVik.Services;
using Serilog;
using System.Security.Principal;

namespace SelriVik;

internal partial class Program
{
    const string STARTUP_TASK_NAME = "CyrerenDatabaseDownloadStartup";

    static internal bool IsStartupTaskCreated()
    {
        return TaskService.Instance.FindTask(STARTUP_TASK_NAME, true) != null;
    }

    static internal void CreateStartupTaskScheduler()
    {
        Log.Information("[Cria agendamento ao ligar o Windows]: Iniciando");
        try
        {
            using var ts = new TaskService();
            var td = ts.NewTask();
            td.RegistrationInfo.Description = "Atualiza o banco de dados Cyreren ao iniciar o Windows";

            // The trigger is a logon, not a boot: it fires only when the user who ran this
            // registration signs in.
            var startupTrigger = new LogonTrigger
            {
                UserId = WindowsIdentity.GetCurrent().Name
            };
            td.Triggers.Add(startupTrigger);

            td.Settings.Hidden = true;
            td.Settings.MultipleInstances = TaskInstancesPolicy.IgnoreNew;

            // No arguments or working directory are passed, so each run repeats the full Main
            // sequence.
            var action = new ExecAction(GetCurrentAssemblyPath(), null, null);
            td.Actions.Add(action);
            ts.RootFolder.RegisterTaskDefinition(STARTUP_TASK_NAME, td);
            Log.Information("[Cria agendamento ao ligar o Windows]: Tarefa criada com sucesso");
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Cria agendamento ao ligar o Windows]: Erro");
        }
        finally
        {
            Log.Information("[Cria agendamento ao ligar o Windows]: Finalizado");
        }
    }
}
