/*
 * Wraps the observacaoCliente REST endpoints under Settings.API_URL as static async calls that
 * read, count, create, update and delete client notes. Each call checks the token, builds its own
 * HttpClient, ORs TLS 1.1 and 1.2 into the process-wide ServicePointManager.SecurityProtocol,
 * sends the token as a Bearer header and exchanges JSON through Newtonsoft.Json. The read calls
 * turn a failed status into null, an empty sequence or 0, while the write calls throw. Outgoing
 * Data is converted with ToUniversalTime, and Get, GetAll and Create convert the returned Data
 * with ToLocalTime.
 */
using System.Net.Http;
using Newtonsoft.Json;
using ValraRen.Configuration;
using ValraRen.Helpers.Extensions;
using System.Net;
using System.Text;

namespace ValraRen.Services.ObservacaoCliente
{
    public static class ObservacaoClienteServices
    {
        #region Leitura de dados
        /// <summary>
        /// Returns null both for a non-success status and for a body that deserializes to null, so
        /// callers cannot tell a missing note from a failed request.
        /// </summary>
        public static async Task<ObservacaoCliente> Get(int observacaoID, string token)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(token);
            using var http = new HttpClient();
            // The |= keeps whatever protocols are already enabled and adds these two; the setting
            // is static, so it affects every later connection in the process, not just this
            // client.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);
            string endpoint = $"{Settings.API_URL}/observacaoCliente/{observacaoID}";

            var response = await http.GetAsync(endpoint);
            if (!response.IsSuccessStatusCode)
            {
                return null;
            }

            string conteudo = await response.Content.ReadAsStringAsync();
            var observacao = JsonConvert.DeserializeObject<ObservacaoCliente>(conteudo);
            if (observacao == null)
            {
                return null;
            }

            //Converção para data local
            observacao.Data = observacao.Data.ToLocalTime();

            return observacao;
        }

        public static async Task<IEnumerable<ObservacaoClienteResponse>> GetAll(string cnpjCliente, string token)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(token);
            using var http = new HttpClient();
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);
            // EscapeDataString keeps characters such as '/' inside the CNPJ from splitting the
            // path, so "a/b" becomes "a%2Fb". A null cnpjCliente makes it throw
            // ArgumentNullException, since only the token is checked above.
            string endpoint = Settings.API_URL + "/observacaoCliente/cnpj/" + Uri.EscapeDataString(cnpjCliente);

            var response = await http.GetAsync(endpoint);
            if (!response.IsSuccessStatusCode)
            {
                // A non-success status yields an empty collection rather than null, so callers can
                // enumerate the result without a null check.
                return [];
            }

            string conteudo = await response.Content.ReadAsStringAsync();
            var observacoes = JsonConvert.DeserializeObject<IEnumerable<ObservacaoClienteResponse>>(conteudo);
            if (observacoes == null)
            {
                return [];
            }

            //Converção para data local
            return observacoes.Select(observacao =>
            {
                // This Select is lazy, so the conversion runs on the returned objects only when
                // the caller enumerates the result, not before GetAll completes.
                observacao.Data = observacao.Data.ToLocalTime();
                return observacao;
            });
        }

        public static async Task<int> Count(string cnpjCliente, string token)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(token);
            using var http = new HttpClient();
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);
            string endpoint = Settings.API_URL + "/observacaoCliente/count/" + Uri.EscapeDataString(cnpjCliente);

            var response = await http.GetAsync(endpoint);
            if (!response.IsSuccessStatusCode)
            {
                return 0;
            }

            string conteudo = await response.Content.ReadAsStringAsync();
            // The body is expected to be a bare JSON number, so "7" deserializes to 7. A failed
            // request also yields 0 above, so 0 does not tell an empty list from an error.
            return JsonConvert.DeserializeObject<int>(conteudo);
        }
        #endregion

        #region Escrita de dados
        public static async Task<ObservacaoCliente> Create(ObservacaoClienteRequest novaObservacaoCliente, string token)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(novaObservacaoCliente, token);
            using var http = new HttpClient();
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

            //Convertendo para data UTC
            ObservacaoClienteRequest requestBody = new()
            {
                Observacao = novaObservacaoCliente.Observacao,
                Privado = novaObservacaoCliente.Privado,
                Data = novaObservacaoCliente.Data.ToUniversalTime(),
                CNPJ = novaObservacaoCliente.CNPJ,
            };

            string endpoint = Settings.API_URL + "/observacaoCliente/";
            // Serializes the UTC copy built above rather than the caller's object, so
            // novaObservacaoCliente.Data keeps its local value and only the four listed fields are
            // sent.
            var content = new StringContent(JsonConvert.SerializeObject(requestBody), Encoding.UTF8, "application/json");

            var response = await http.PostAsync(endpoint, content);
            if (!response.IsSuccessStatusCode)
            {
                // Unlike the read methods, a failure here throws a plain Exception, so callers
                // must catch it to handle a rejected create.
                throw new Exception("Erro ao criar a observação de cliente");
            }

            string conteudo = await response.Content.ReadAsStringAsync();
            var observacao = JsonConvert.DeserializeObject<ObservacaoCliente>(conteudo)
                ?? throw new Exception("Erro ao criar observação de cliente");

            //Convertendo para data local
            observacao.Data = observacao.Data.ToLocalTime();

            return observacao;
        }

        public static async Task<ObservacaoCliente> Update(ObservacaoCliente observacaoCliente, string token)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(observacaoCliente, token);
            using var http = new HttpClient();
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

            //Convertendo para data UTC
            ObservacaoCliente requestBody = new()
            {
                ID = observacaoCliente.ID,
                UsuarioClienteID = observacaoCliente.UsuarioClienteID,
                Observacao = observacaoCliente.Observacao,
                Privado = observacaoCliente.Privado,
                Data = observacaoCliente.Data.ToUniversalTime(),
                CNPJ = observacaoCliente.CNPJ,
            };

            // Update targets the same base path as Create but with PUT, so the note is identified
            // by the ID inside the body, not in the URL.
            string endpoint = Settings.API_URL + "/observacaoCliente/";
            var content = new StringContent(JsonConvert.SerializeObject(requestBody), Encoding.UTF8, "application/json");

            var response = await http.PutAsync(endpoint, content);
            if (!response.IsSuccessStatusCode)
            {
                throw new Exception("Erro ao atualizar a observação de cliente");
            }

            string conteudo = await response.Content.ReadAsStringAsync();
            return JsonConvert.DeserializeObject<ObservacaoCliente>(conteudo) ?? 
                throw new Exception("Erro ao atualizar observação de cliente");
        }

        public static async Task Delete(int observacaoID, string token)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(token);
            using var http = new HttpClient();
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);
            // The ID is an int, so it is interpolated straight into the path without escaping.
            string endpoint = $"{Settings.API_URL}/observacaoCliente/{observacaoID}";

            var response = await http.DeleteAsync(endpoint);
            // Only the status is checked; any response body is ignored, and the task completes
            // with no value on success.
            if (!response.IsSuccessStatusCode)
            {
                throw new Exception("Erro ao tentar excluir a observação de cliente");
            }
        }
        #endregion
    }
}
