using System.Net.Http;
using System.Text;
using Newtonsoft.Json;
using ValraRen.Configuration;

namespace ValraRen.Services
{
    /// <summary>
    /// "Forgot my password" on the company API: a code is sent to the user's e-mail, then the code and
    /// the new password replace the old one. Both ask for the licence the user signs in with. A refused
    /// request throws with the API's answer, which the screens show.
    /// </summary>
    public static class AutenticacaoService
    {
        public static async Task SolicitarCodigoTrocaSenha(string email, string licenca)
        {
            await EnviarAsync(HttpMethod.Post, "/v3/clientes/usuarios/senha/codigo", new { Email = email, ChaveLicenca = licenca });
        }

        public static async Task TrocarSenha(string email, string codigo, string senha, string licenca)
        {
            await EnviarAsync(HttpMethod.Put, "/v3/clientes/usuarios/senha", new { Email = email, Codigo = codigo, Senha = senha, ChaveLicenca = licenca });
        }

        private static async Task EnviarAsync(HttpMethod metodo, string rota, object corpo)
        {
            using var http = new HttpClient { Timeout = TimeSpan.FromMinutes(1) };
            using var requisicao = new HttpRequestMessage(metodo, Settings.API_URL.TrimEnd('/') + rota)
            {
                Content = new StringContent(JsonConvert.SerializeObject(corpo), Encoding.UTF8, "application/json")
            };
            using var resposta = await http.SendAsync(requisicao);
            if (!resposta.IsSuccessStatusCode)
            {
                var mensagem = await resposta.Content.ReadAsStringAsync();
                throw new Exception(string.IsNullOrWhiteSpace(mensagem) ? $"O servidor respondeu {(int)resposta.StatusCode}." : mensagem);
            }
        }
    }
}
