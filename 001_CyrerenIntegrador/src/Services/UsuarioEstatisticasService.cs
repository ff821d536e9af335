/*
 * Fetches per-user usage statistics for a date range from the CRM API and returns them with
 * last-access times converted to local time.
 */
using Newtonsoft.Json;
using Cyreren.Core.Helpers;
using Cyreren.Core.Services;
using Cyreren.Integrador.Views.Usuarios;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Services
{
    public static class UsuarioEstatisticasService
    {
        public async static Task<List<EstatisticaListaItem>> GetAll(string token, DateTime dataInicial, DateTime dataFinal)
        {
            using var http = CRMServices.GetApi(token);

            var url = $"v2/clientes/usuarios/relatoriousabilidade";

            var response = await http.PostObjectAsync(url, new { dataInicial, dataFinal });

            // When the request fails, the response body becomes the exception message.
            if (!response.IsSuccessStatusCode)
            {
                var mensagemErro = await response.Content.ReadAsStringAsync();
                throw new Exception(mensagemErro);
            }

            var body = await response.Content.ReadAsStringAsync();
            var usuarios = JsonConvert.DeserializeObject<List<EstatisticaListaItem>>(body);

            return usuarios
                .Select(item => {
                    // ToLocalTime treats an Unspecified kind as UTC, so times without a kind are
                    // shifted by the local offset; the items are changed in place.
                    item.UltimoAcesso = item.UltimoAcesso.ToLocalTime();
                    return item;
                })
                .ToList();
        }
    }
}
