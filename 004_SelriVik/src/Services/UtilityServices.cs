/*
 * Estimates the last use of the products as the newest write time among the files in the Análises
 * folder and in the Mapas and Integrador logs folders. Missing folders are skipped, and subfolders
 * are not searched.
 */
using Cyreren.Core.Helpers;

namespace SelriVik.Services;

public static class UtilityServices
{
    public static DateTime GetUltimoAcessoAoSistema()
    {
        var diretorios = new List<string>
        {
            PastasPadrao.GetPastaAnalises(),
            Path.Combine(PastasPadrao.GetPastaMapas(), "logs"),
            Path.Combine(PastasPadrao.GetPastaIntegrador(), "logs")
        }.Where(d => Directory.Exists(d));

        return diretorios
                .SelectMany(diretorio => new DirectoryInfo(diretorio).GetFiles())
                .Select(file => file.LastWriteTime)
                .OrderByDescending(data => data)
                .FirstOrDefault();
    }
}
