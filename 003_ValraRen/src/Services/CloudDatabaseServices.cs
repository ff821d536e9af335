/*
 * Asks the Cyreren cloud service whether a newer database exists for a license key and downloads
 * it only when one does. Each stage is logged under one shared prefix.
 */
using System;
using System.Threading.Tasks;
using Cyreren.Services;
using Serilog;

namespace ValraRen.Services
{
    public static class CloudDatabaseServices
    {
        public static async Task DownloadBancoNuvemAsync(string chaveLicenca)
        {
            // A blank or whitespace-only key is rejected before any logging or network call.
            if (string.IsNullOrWhiteSpace(chaveLicenca))
                throw new ArgumentNullException("chaveLicenca", "Licença de uso obrigatória");

            Log.Information($"[Carregar banco da nuvem]: Iniciando...");

            try
            {
                bool novoBancoDeDados = await Cyreren.Services.CloudDatabaseServices.HasNewCloudDatabaseAsync(chaveLicenca);

                // Returning here still runs the finally block, so "Finalizado" is logged even when
                // nothing was downloaded.
                if (!novoBancoDeDados)
                    return;

                Log.Information($"[Carregar banco da nuvem]: Novo banco encontrado na nuvem. Realizando download...");

                await Cyreren.Services.CloudDatabaseServices.DownloadDatabase(chaveLicenca);

                Log.Information($"[Carregar banco da nuvem]: Banco atualizado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Carregar banco da nuvem]: Erro");
                // The error is logged and then rethrown with its original stack, so the caller
                // still sees the failure.
                throw;
            }
            finally
            {
                Log.Information($"[Carregar banco da nuvem]: Finalizado");
            }

        }
    }
}
