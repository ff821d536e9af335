/*
 * Reads, creates and deletes goals through an HTTP API at Settings.API_URL under /v2/metas,
 * sending the caller's token as a Bearer header. It also builds a fixed demonstration list without
 * any request. Each call creates its own HttpClient and widens the process-wide TLS flags before
 * sending. Failures are handled differently per call: GetAll returns an empty list on a
 * non-success status and logs and rethrows other exceptions, while Create and Delete throw on a
 * non-success status.
 */
using ValraRen.Configuration;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Newtonsoft.Json;
using Serilog;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace ValraRen.Services.MetaServices;

static class MetaServices
{
    /// <summary>
    /// Builds five sample goals dated from today, each with ID 0, client 0 and the "Demonstração"
    /// user. They are the current year, the current month, the previous year, a yearly
    /// client-opening count and a yearly value split by state.
    /// </summary>
    public static IEnumerable<MetaResponse> GetAllDemonstration()
    {
        var metas = new List<MetaResponse>();

        metas.Add(new MetaResponse
        {
            ClienteID = 0,
            DataInicio = DateTime.Today.ToDateOnly().PrimeiroDiaDoAno(),
            DataFim = DateTime.Today.ToDateOnly().UltimoDiaDoAno(),
            ID = 0,
            Nome = $"Meta {DateTime.Today.Year}",
            Restrito = false,
            UsuarioClienteID = 0,
            UsuarioClienteNome = "Demonstração",
            Valor = 10000000,
            MetaTipoID = ValraRen.Views.Modulos.Acompanhamento.Metas.eTipoMeta.Valor,
            Segmentacao = ValraRen.Views.Modulos.Acompanhamento.Metas.eSegmentacaoMeta.Nenhuma,
            Observacoes = "Meta principal da empresa",
        });

        metas.Add(new MetaResponse
        {
            ClienteID = 0,
            DataInicio = DateTime.Today.ToDateOnly().PrimeiroDiaDoMes(),
            DataFim = DateTime.Today.ToDateOnly().UltimoDiaDoMes(),
            ID = 0,
            Nome = $"Meta {new Mes(DateTime.Today.Month, DateTime.Today.Year)}",
            Restrito = false,
            UsuarioClienteID = 0,
            UsuarioClienteNome = "Demonstração",
            Valor = 1300000,
            MetaTipoID = ValraRen.Views.Modulos.Acompanhamento.Metas.eTipoMeta.Valor,
            Segmentacao = ValraRen.Views.Modulos.Acompanhamento.Metas.eSegmentacaoMeta.Nenhuma,
            Observacoes = "Meta parcial do mês",
        });

        // The previous year's range comes from subtracting one year from today before taking the
        // first and last day of that year. This entry has no Observacoes.
        metas.Add(new MetaResponse
        {
            ClienteID = 0,
            DataInicio = DateTime.Today.ToDateOnly().AddYears(-1).PrimeiroDiaDoAno(),
            DataFim = DateTime.Today.ToDateOnly().AddYears(-1).UltimoDiaDoAno(),
            ID = 0,
            Nome = $"Meta {DateTime.Today.Year - 1}",
            Restrito = false,
            UsuarioClienteID = 0,
            UsuarioClienteNome = "Demonstração",
            Valor = 9000000,
            Segmentacao = ValraRen.Views.Modulos.Acompanhamento.Metas.eSegmentacaoMeta.Nenhuma,
            MetaTipoID = ValraRen.Views.Modulos.Acompanhamento.Metas.eTipoMeta.Valor,
        });

        // This goal is counted in openings rather than value, so Aberturas is 500 and Valor is 0.
        metas.Add(new MetaResponse
        {
            ClienteID = 0,
            DataInicio = DateTime.Today.ToDateOnly().PrimeiroDiaDoAno(),
            DataFim = DateTime.Today.ToDateOnly().UltimoDiaDoAno(),
            ID = 0,
            UsuarioClienteID = 0,
            Aberturas = 500,
            Valor = 0,
            Nome = "Abertura de clientes no ano",
            Restrito = false,
            UsuarioClienteNome = "Demonstração",
            MetaTipoID = ValraRen.Views.Modulos.Acompanhamento.Metas.eTipoMeta.AberturaClientes,
            Segmentacao = ValraRen.Views.Modulos.Acompanhamento.Metas.eSegmentacaoMeta.Nenhuma,
            Observacoes = "Meta de dobrar carteira de clientes esse ano",
        });

        // A per-filter goal whose top-level Valor is 0. The amounts sit in the state entries
        // below, which add up to 500000 + 200000 + 100000 + 10000 = 810000.
        metas.Add(new MetaResponse
        {
            ClienteID = 0,
            DataInicio = DateTime.Today.ToDateOnly().PrimeiroDiaDoAno(),
            DataFim = DateTime.Today.ToDateOnly().UltimoDiaDoAno(),
            ID = 0,
            UsuarioClienteID = 0,
            Valor = 0,
            Nome = "Meta por estado",
            Restrito = false,
            UsuarioClienteNome = "Demonstração",
            Segmentacao = ValraRen.Views.Modulos.Acompanhamento.Metas.eSegmentacaoMeta.PorFiltro,
            MetaTipoID = ValraRen.Views.Modulos.Acompanhamento.Metas.eTipoMeta.Valor,
            Filtros = new MetaResponseFiltro()
            {
                TipoFiltro = Cyreren.Services.Model.eTipo.Estado,
                Filtros = new()
                {
                    new MetaResponseFiltroValor()
                    {
                        ID = 1,
                        Filtro = "SP",
                        Valor = 500000
                    },
                    new MetaResponseFiltroValor()
                    {
                        ID = 2,
                        Filtro = "RJ",
                        Valor = 200000
                    },
                    new MetaResponseFiltroValor()
                    {
                        ID = 2,
                        Filtro = "SC",
                        Valor = 100000
                    },
                    new MetaResponseFiltroValor()
                    {
                        ID = 2,
                        Filtro = "AM",
                        Valor = 10000
                    }
                },
            }
        });

        return metas;
    }

    /// <summary>
    /// Fetches all goals for the given token. A non-success status yields an empty list without an
    /// error log, and a null deserialization result also becomes an empty list. Exceptions from the
    /// token check, the request or deserialization are logged and then rethrown.
    /// </summary>
    public static async Task<IEnumerable<MetaResponse>> GetAll(string token)
    {
        Log.Information("[API de metas]: Iniciando...");
        try
        {
            ValraRen.Helpers.Extensions.ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(token);

            using (HttpClient http = new())
            {
                // Widens the process-wide TLS flags with OR, keeping whatever was already set,
                // before the request goes out.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                http.DefaultRequestHeaders.Add("Authorization", $"Bearer {token}");

                string url = $"{Settings.API_URL}/v2/metas/";

                HttpResponseMessage response = await http.GetAsync(url);

                if (!response.IsSuccessStatusCode)
                {
                    return new List<MetaResponse>();
                }

                // The whole body is read as a JSON array of goals. A body of null gives a null
                // result, which the return turns into an empty list.
                IEnumerable<MetaResponse>? ret = JsonConvert.DeserializeObject<IEnumerable<MetaResponse>>(await response.Content.ReadAsStringAsync());
                Log.Information("[API de metas]: Metas carregadas com sucesso");
                return ret ?? new List<MetaResponse>();
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[API de metas]: Erro ao buscar metas");
            // The bare throw keeps the original stack trace after the error has been logged.
            throw;
        }
    }

    /// <summary>
    /// The endpoint is picked from novaMeta.Segmentacao before anything is sent, so an unsupported
    /// value throws without a request. The whole request object is posted as JSON, and the created
    /// goal is read back from the response. A null result is turned into an exception rather than
    /// returned.
    /// </summary>
    public static async Task<MetaResponse> Create(MetaCreateRequest novaMeta, string token)
    {
        ValraRen.Helpers.Extensions.ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(novaMeta, token);

        using var http = new HttpClient();

        ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

        http.DefaultRequestHeaders.Add("Authorization", $"Bearer {token}");

        string url;

        switch (novaMeta.Segmentacao)
        {
            case ValraRen.Views.Modulos.Acompanhamento.Metas.eSegmentacaoMeta.Nenhuma:
                url = $"{Settings.API_URL}/v2/metas/simples/";
                break;

            case ValraRen.Views.Modulos.Acompanhamento.Metas.eSegmentacaoMeta.PorFiltro:
                url = $"{Settings.API_URL}/v2/metas/filtros/";
                break;

            case ValraRen.Views.Modulos.Acompanhamento.Metas.eSegmentacaoMeta.PorUsuario:
                url = $"{Settings.API_URL}/v2/metas/usuarios/";
                break;

            default:
                throw new Exception("Tipo de meta não suportada");
        }

        HttpContent content = new StringContent(JsonConvert.SerializeObject(novaMeta), Encoding.UTF8, "application/json");

        HttpResponseMessage response = await http.PostAsync(url, content);

        // Any non-2xx status throws a fixed message, and neither the status nor the response body
        // is included in it.
        if (!response.IsSuccessStatusCode)
        {
            throw new Exception("Erro ao criar a meta");
        }

        return JsonConvert.DeserializeObject<MetaResponse>(await response.Content.ReadAsStringAsync()) ?? throw new Exception("Erro ao criar meta");
    }

    /// <summary>
    /// Deletes the goal whose id is placed in the URL path. The id itself is not checked here, and
    /// any non-2xx status throws.
    /// </summary>
    public static async Task Delete(int id, string token)
    {
        ValraRen.Helpers.Extensions.ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(token);

        using var http = new HttpClient();
        ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

        http.DefaultRequestHeaders.Add("Authorization", $"Bearer {token}");

        string url = $"{Settings.API_URL}/v2/metas/{id}";

        HttpResponseMessage response = await http.DeleteAsync(url);

        if (!response.IsSuccessStatusCode)
        {
            throw new Exception("Erro ao tentar excluir a meta");
        }
    }
}
