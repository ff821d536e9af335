using System.Net;
using System.Threading.Tasks;
using Cyreren.Core.Model;
using Cyreren.Core.Services;
using Newtonsoft.Json;

namespace Cyreren.Core.API
{
    /// <summary>
    /// The customer as the company API returns it to a signed-in administrator: the CRM record plus
    /// the price of one extra user.
    /// </summary>
    public class Cliente : ClienteCRM
    {
        public decimal ValorUsuarioExtra { get; set; }

        /// <summary>
        /// GET clientes with the token: the signed-in user's customer; null when it is not the
        /// customer of this licence key.
        /// </summary>
        public static async Task<Cliente> GetClienteAsync(string chaveLicenca, string token)
        {
            using (var http = CRMServices.GetApi(token))
            {
                var response = await http.GetAsync("clientes");
                if (response.StatusCode == HttpStatusCode.NotFound)
                    return null;
                response.EnsureSuccessStatusCode();
                var cliente = JsonConvert.DeserializeObject<Cliente>(await response.Content.ReadAsStringAsync());
                return cliente != null && cliente.ChaveLicenca == chaveLicenca ? cliente : null;
            }
        }
    }
}
