/*
 * Keeps the licence in a static field, loaded once from the idCliente.lcs key file in the analyses
 * folder. It also installs a new licence file and keeps the previous one as idCliente_antiga.lcs.
 */
using Cyreren.Core.Helpers;
using Cyreren.Core.Licenciamento;
using System.IO;
using System.Threading.Tasks;

namespace Cyreren.Analises.Services
{
    public static class LicencaStorage
    {
        static Licenca _licenca;

        public static async Task<Licenca> GetLicencaAsync()
        {
            if (_licenca != null)
            {
                return _licenca;
            }
            else
            {
                // With no key file, an empty key is passed to Licenca.GetLicencaAsync.
                string chave = "";
                string caminhoChaveCliente = Path.Combine(PastasPadrao.GetPastaAnalises(), "idCliente.lcs");

                if (File.Exists(caminhoChaveCliente))
                {
                    chave = File.ReadAllText(caminhoChaveCliente);
                }

                _licenca = await Licenca.GetLicencaAsync(chave, eSistema.Analise);
                System.Console.WriteLine("Novo objeto de licença criado");
                return _licenca;
            }
        }

        public static async Task<Licenca> SetNovaLicencaAsyc(string caminhoNovaLicenca)
        {
            string pasta = PastasPadrao.GetPastaAnalises() + Path.DirectorySeparatorChar;

            // Se existir backup da licença anterior, remove
            if (File.Exists(pasta + "idCliente_antiga.lcs"))
            {
                File.Delete(pasta + "idCliente_antiga.lcs");
            }

            // Se existir licença atual, guarda como backup
            if (File.Exists(pasta + "idCliente.lcs"))
            {
                // Only one backup is kept. The old backup is deleted first because File.Copy will
                // not overwrite an existing file, and the current file is removed so the copy
                // below can create it.
                File.Copy(pasta + "idCliente.lcs", pasta + "idCliente_antiga.lcs");
                File.Delete(pasta + "idCliente.lcs");
            }

            File.Copy(caminhoNovaLicenca, pasta + "idCliente.lcs"); // Cola nova licença
            // The key is read from the source path, and the licence returned is not stored in
            // _licenca, so GetLicencaAsync keeps returning any licence it cached earlier.
            return await Licenca.GetLicencaAsync(File.ReadAllText(caminhoNovaLicenca), eSistema.Analise);
        }
    }
}
