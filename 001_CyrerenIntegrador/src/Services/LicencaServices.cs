/*
 * Answers license questions by querying the CRM service with a license key and returning a single
 * field of the reply. Geolocation consumption is forwarded only for positive amounts.
 */
using System;
using System.Threading.Tasks;
using Cyreren.Core;
using Cyreren.Core.Services;

namespace Cyreren.Integrador.Services
{
    public static class LicencaServices
    {
        public static async Task<bool> PermiteCriacaoUsuarios(string chaveLicenca)
        {
            var cliente = await CRMServices.GetClienteCRMAsync(chaveLicenca);
            return cliente.PermiteLogins;
        }

        public static async Task<int> NumeroMaximoUsuarios(string chaveLicenca)
        {
            var cliente = await CRMServices.GetClienteCRMAsync(chaveLicenca);
            return cliente.Usuarios;
        }

        public static async Task<int> GetGeolocalizacoesDisponiveis(string chaveLicenca)
        {
            var cliente = await CRMServices.GetLocalizacoesDisponiveisAsync(chaveLicenca);
            return cliente.LocalizacoesDisponiveis;
        }

        /// <summary>
        /// Uses the same call as GetGeolocalizacoesDisponiveis, so reading both values invokes it
        /// twice.
        /// </summary>
        public static async Task<string> GetChaveGoogle(string chaveLicenca)
        {
            var cliente = await CRMServices.GetLocalizacoesDisponiveisAsync(chaveLicenca);
            return cliente.ChaveGoogle;
        }

        public static async Task ConsomeGeolocalizacoesAsync(int quantidade, string chave)
        {
            // Zero or negative quantities skip the CRM call entirely, so nothing is consumed.
            if (quantidade > 0)
                await CRMServices.ConsomeGeolocalizacoes(quantidade, chave);
        }
    }
}
