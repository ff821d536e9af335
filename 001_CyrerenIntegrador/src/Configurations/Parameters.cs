/*
 * Holds shared integration settings as static fields that are not readonly, so any code can
 * reassign them at runtime: a key, a daily geolocation limit, a geolocation cache file name and
 * three API base URLs, each passed through Enderecos.Resolve once when the class is first
 * initialized.
 */
using Cyreren.Core.Helpers;

namespace Cyreren.Integrador.Configurations
{
    public static class Parameters
    {
        #region Configurações Comuns
        public static string CHAVE_CYREREN = "00000000-0000-0000-0000-000000000000";

        public static int MAXIMO_GEOLOCALIZACOES_DIARIAS = 500;

        #endregion

        #region APIs
        public static string CRM_API_BASE_URL = Enderecos.Resolve("https://api-one.example");

        public static string MOBILE_API_BASE_URL = Enderecos.Resolve("https://api-two.example");
        public static string NOME_BANCO_CACHE_GEOLOCALIZACOES = "Geolocalizacoes.backup";

        public static string MOBILE_API_OLD_BASE_URL = Enderecos.Resolve("https://api-three.example");
        #endregion
    }
}
