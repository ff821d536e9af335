/*
 * Looks up the customer for a licence key over HTTP and parses the JSON body into a Cliente. A
 * blank key, a 404 and any status other than 200 each throw before parsing.
 */
using Cyreren.Core.Helpers;
using SelriVik.Models;
using System.Net.Http;
using System.Text.Json;

namespace SelriVik.Services;

public static class CrmApi
{
    // The default address, unless the CYREREN_CRM_API setting points it elsewhere.
    static readonly string URL_BASE = Enderecos.Resolve("https://crm-api.example");

    public static async Task<Cliente?> GetCustomer(string key)
    {
        if (string.IsNullOrWhiteSpace(key))
        {
            throw new Exception("Chave obrigatória");
        }

        using var http = new HttpClient();

        var url = $"{URL_BASE}/clientes/licenca/{key}";
        var response = await http.GetAsync(url);
        ValidateResponse(response);
        var customerJson = await response.Content.ReadAsStringAsync();

        // System.Text.Json matches property names case-sensitively by default and reads Status as
        // its number. A body of null returns null.
        return JsonSerializer.Deserialize<Cliente>(customerJson);
    }

    private static void ValidateResponse(HttpResponseMessage response)
    {
        if (response.StatusCode == System.Net.HttpStatusCode.NotFound)
        {
            throw new Exception("Cliente não encontrado para esta licença.");
        }
        if (response.StatusCode != System.Net.HttpStatusCode.OK)
        {
            throw new Exception("Não foi possível validar a licença. Tenta novamente mais tarde.");
        }
    }
}
