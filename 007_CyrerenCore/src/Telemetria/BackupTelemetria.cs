/*
 * Keeps telemetry events in a JSON file in the integrator folder, so they outlast the process
 * until they are sent. Adicionar reads the whole list, appends to it and rewrites the file.
 * GetEventos reads the list back, and ExcluiBackup deletes the file.
 */
using Newtonsoft.Json;
using Cyreren.Core.Licenciamento;
using Cyreren.Core.Services;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;

namespace Cyreren.Core.Telemetria
{
    public static class BackupTelemetria
    {
        private static string _arquivo = Path.Combine(Helpers.PastasPadrao.GetPastaIntegrador(), "telemetriav2.json");

        public static void ExcluiBackup()
        {
            try
            {
                if (File.Exists(_arquivo))
                {
                    File.Delete(_arquivo);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        /// <summary>
        /// Reads, appends and writes the whole file. If reading fails, GetEventos rethrows, the
        /// catch here logs the error, and the new events are not saved.
        /// </summary>
        public static void Adicionar(List<TelemetriaEvento> eventos)
        {
            try
            {
                var cache = GetEventos();
                cache.AddRange(eventos);
                SalvarBackup(cache);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        private static void SalvarBackup(List<TelemetriaEvento> cache)
        {
            try
            {
                var strBackup = JsonConvert.SerializeObject(cache);
                // Each save overwrites the file with the full list.
                File.WriteAllText(_arquivo, strBackup);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        public static List<TelemetriaEvento> GetEventos()
        {
            try
            {
                // A missing file means there are no backed-up events, returned as an empty list.
                if (!File.Exists(_arquivo))
                {
                    return new List<TelemetriaEvento>();
                }

                var strBackup = File.ReadAllText(_arquivo);
                var lstBackup = JsonConvert.DeserializeObject<List<TelemetriaEvento>>(strBackup);
                return lstBackup;
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
                throw;
            }
        }
    }
}
