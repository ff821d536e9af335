/*
 * Registers a hidden Windows scheduled task that relaunches this executable every 30 minutes, and
 * checks by name whether that task already exists. Main calls the check first, so registration
 * runs only when the task is absent. Registration errors are logged and swallowed, never thrown to
 * the caller.
 */
using Microsoft.Win32.TaskScheduler;
using Serilog;

namespace SelriVik;

internal partial class Program
{
    const string RECURRENT_TASK_NAME = "CyrerenDatabaseDownloadRecurrent";

    static internal bool IsRecurrentTaskCreated()
    {
        // The true argument makes FindTask search subfolders too, so a copy registered outside the
        // root still counts as present.
        return TaskService.Instance.FindTask(RECURRENT_TASK_NAME, true) != null;
    }

    static internal void CreateRecurrentTaskScheduler()
    {
        Log.Information("[Cria agendamento recorrente]: Iniciando");
        try
        {
            using var ts = new TaskService();

            var td = ts.NewTask();
            td.RegistrationInfo.Description = "Atualiza o banco de dados Cyreren periodicamente";

            td.Settings.Hidden = true;
            td.Settings.MultipleInstances = TaskInstancesPolicy.IgnoreNew;

            // The first run is at 00:30 on the day of registration, then one every 30 minutes.
            // Each run is stopped after 30 minutes, and IgnoreNew above skips a trigger while a
            // run is still active.
            var timeTrigger = new TimeTrigger(DateTime.Today.AddMinutes(30))
            {
                Repetition =
                {
                    Interval = TimeSpan.FromMinutes(30)
                },
                ExecutionTimeLimit = TimeSpan.FromMinutes(30)
            };
            td.Triggers.Add(timeTrigger);

            var action = new ExecAction(GetCurrentAssemblyPath(), null, null);
            td.Actions.Add(action);
            ts.RootFolder.RegisterTaskDefinition(RECURRENT_TASK_NAME, td);

            Log.Information("[Cria agendamento recorrente]: Tarefa criada com sucesso");
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Cria agendamento recorrente]: Erro");
        }
        finally
        {
            Log.Information("[Cria agendamento recorrente]: Finalizado");
        }
    }
}
