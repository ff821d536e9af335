/*
 * Registers a recurring Windows scheduled task that runs an executable with arguments once a day
 * at a fixed time. The constructor only stores the settings. Nothing reaches the Task Scheduler
 * until Salvar builds a task definition from them and registers it under the given name in the
 * root folder.
 */
using Microsoft.Win32.TaskScheduler;
using Newtonsoft.Json;
using Cyreren.Integrador.Helpers;
using Serilog;
using System;

namespace Cyreren.Integrador.Helpers
{
    public class AgendamentoWindows
    {
        private readonly DateTime _horario;
        private readonly string _nome;
        private readonly string _descricao;
        private readonly string _caminhoExecutavel;
        private readonly string _parametros;

        public AgendamentoWindows(DateTime horario, string nome, string descricao, string caminhoExecutavel, string parametros)
        {
            _horario = horario;
            _nome = nome;
            _descricao = descricao;
            _caminhoExecutavel = caminhoExecutavel;
            _parametros = parametros;
        }

        public void Salvar()
        {
            using (TaskService taskService = new TaskService())
            {
                TaskDefinition taskDefinition = taskService.NewTask();

                taskDefinition.RegistrationInfo.Description = _descricao;

                // Only the time of day is taken from _horario and placed on today's date. For
                // example, a horario of 14:30:15 on any date gives today at 14:30:15 as the first
                // run.
                DateTime startTime = DateTime.Today.AddHours(_horario.Hour).AddMinutes(_horario.Minute).AddSeconds(_horario.Second);

                taskDefinition.Triggers.Add(new DailyTrigger(1)
                {
                    DaysInterval = 1,
                    StartBoundary = startTime,
                    ExecutionTimeLimit = TimeSpan.FromHours(6)
                });

                // Lets the task start on battery power; the six-hour limit below matches the one
                // set on the trigger.
                taskDefinition.Settings.DisallowStartIfOnBatteries = false;
                taskDefinition.Settings.ExecutionTimeLimit = TimeSpan.FromHours(6);
                taskDefinition.Settings.AllowHardTerminate = true;

                taskDefinition.Actions.Add(new ExecAction(_caminhoExecutavel, _parametros));

                taskService.RootFolder.RegisterTaskDefinition(_nome, taskDefinition);
            }
        }
    }
}
