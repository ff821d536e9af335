using System.IO;
using Cyreren.Services;
using Cyreren.Services.Licenciamento;

namespace ValraRen.Storages;

/// <summary>
/// The licence of this program (eSistema.Mapas), read once per process: the local copy, else the
/// key file (idCliente.lcs) checked online. SetNovaLicencaAsyc puts a new key file in the maps
/// folder, keeping the previous one as idCliente_antiga.lcs.
/// </summary>
public static class LicencaStorage
{
    private static Licenca? _licenca;

    public static async Task<Licenca> GetLicencaAsync()
    {
        return _licenca ??= await Licenca.GetLicencaAsync(eSistema.Mapas);
    }

    public static Licenca GetLicencaDemonstracao() => Licenca.GetLicencaDemonstracao();

    public static async Task<Licenca> SetNovaLicencaAsyc(string caminhoNovaLicenca)
    {
        string pasta = PastasPadrao.GetPastaMapas();
        string atual = Path.Combine(pasta, "idCliente.lcs");
        string antiga = Path.Combine(pasta, "idCliente_antiga.lcs");

        if (File.Exists(antiga))
            File.Delete(antiga);

        if (File.Exists(atual))
            File.Move(atual, antiga);

        File.Copy(caminhoNovaLicenca, atual);

        _licenca = await Licenca.GetLicencaOnlineAsync(File.ReadAllText(atual), eSistema.Mapas);
        return _licenca;
    }
}
