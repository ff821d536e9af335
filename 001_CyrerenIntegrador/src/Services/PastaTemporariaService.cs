/*
 * Deletes the files in the temporary folder on a best-effort basis, logging problems instead of
 * throwing them.
 */
using Cyreren.Core.Helpers;
using Serilog;
using System.IO;

namespace Cyreren.Integrador.Services
{
    public static class PastaTemporariaService
    {
        public static void LimpaPastaTemporaria()
        {
            try
            {
                string pasta = PastasPadrao.GetPastaTemporaria();
                if (!Directory.Exists(pasta))
                {
                    Log.Warning("[Limpeza de arquivos temporários]: Pasta temporária não existe");
                    return;
                }
                // Directory.GetFiles is not recursive, so subfolders and their contents are left
                // in place.
                foreach (string filename in Directory.GetFiles(pasta))
                {
                    // A file that cannot be deleted is logged and skipped, so the remaining files
                    // are still removed.
                    try
                    {
                        File.Delete(filename);
                    }
                    catch
                    {
                        Log.Warning("[Limpeza de arquivos temporários]: Erro ao apagar arquivo {0}", filename);
                    };
                }
                Log.Information("[Limpeza de arquivos temporários]: Arquivos temporários apagados");
            }
            catch
            {
                Log.Warning("[Limpeza de arquivos temporários]: Erro ao apagar arquivos temporários");
            }
        }
    }
}
