/*
 * Looks up company registration data for a CNPJ, first in a repository cache and then in an
 * external HTTP API, and stores API hits back in the cache. GetDadosReceita drives the flow: it
 * validates the CNPJ, reads the cache, optionally waits, checks for cancellation, calls the API,
 * then saves and returns the result. The structs mirror the API's JSON so that Newtonsoft can map
 * its snake_case keys by property name, and the result is converted to DadosReceita before it is
 * cached or returned. A null result is never cached, so a later lookup for the same CNPJ calls the
 * API again.
 */
using ValraRen.Configuration;
using System;
using System.Net.Http;
using System.Threading.Tasks;
using System.Text.Json;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato;
using ValraRen.Repositories;
using System.Threading;
using Serilog;
using ValraRen.Helpers.Extensions;

namespace ValraRen.Services.Receita
{
    /// <summary>
    /// Nullable members such as porte stay null when their key is missing from the JSON. The
    /// non-nullable atualizado_em is left at DateTime.MinValue in that case, and a JSON null there
    /// makes deserialization throw, which GetFromAPI logs and rethrows.
    /// </summary>
    public struct ReceitaResponse
    {
        public string cnpj_raiz { get; init; }
        public string razao_social { get; init; }
        public string capital_social { get; init; }
        public string responsavel_federativo { get; init; }
        public string criado_em { get; init; }
        public DateTime atualizado_em { get; init; }
        public Objeto? porte { get; init; }
        public Objeto? natureza_juridica { get; init; }
        public Objeto? qualificacao_do_responsavel { get; init; }
        public Socio[] socios { get; init; }
        public SimplesNacional? simples { get; init; }
        public Estabelecimento? estabelecimento { get; init; }
    }

    public struct Objeto
    {
        public int id { get; init; }
        public string descricao { get; init; }
    }

    public struct Socio
    {
        public string cpf_cnpj_socio { get; init; }
        public string nome { get; init; }
        public string tipo { get; init; }
        public string data_entrada { get; init; }
        public string cpf_representante_legal { get; init; }
        public string nome_representante { get; init; }
        public string faixa_etaria { get; init; }
        public string pais_id { get; init; }

        public Objeto? qualificacao_socio { get; init; }
        public Objeto? qualificacao_representante { get; init; }
    }

    public struct Estabelecimento
    {
        public string cnpj { get; init; }
        public string cnpj_raiz { get; init; }
        public string cnpj_ordem { get; init; }
        public string cnpj_digito_verificador { get; init; }
        public string tipo { get; init; }
        public string nome_fantasia { get; init; }
        public string situacao_cadastral { get; init; }
        public string data_situacao_cadastral { get; init; }
        public string data_inicio_atividade { get; init; }
        public string nome_cidade_exterior { get; init; }

        public Pais? pais { get; init; }
        public Estado? estado { get; init; }
        public Cidade? cidade { get; init; }

        public string cep { get; init; }
        public string tipo_logradouro { get; init; }
        public string logradouro { get; init; }
        public string numero { get; init; }
        public string complemento { get; init; }
        public string bairro { get; init; }
                
        public string ddd1 { get; init; }
        public string telefone1 { get; init; }
        public string ddd2 { get; init; }
        public string telefone2 { get; init; }
        public string ddd_fax { get; init; }
        public string fax { get; init; }
        public string email { get; init; }
        public string situacao_especial { get; init; }
        public DateTime? data_situacao_especial { get; init; }

        public Objeto? atividade_principal { get; init; }
        public Objeto[] atividades_secundarias { get; init; }
        public Objeto? motivo_situacao_cadastral { get; init; }
    
        public InscricaoEstadual[] inscricoes_estaduais { get; init; }
        public InscricaoSuframa[] inscricoes_suframa { get; init; }
        public RegimeTributario[] regimes_tributarios { get; init; }
    }

    public struct AtividadeEconomica
    {
        public string id { get; init; }
        public string secao { get; init; }
        public string divisao { get; init; }
        public string grupo { get; init; }
        public string classe { get; init; }
        public string subclasse { get; init; }
        public string descricao { get; init; }
    }

    public struct Pais
    {
        public string id { get; init; }
        public string iso2 { get; init; }
        public string iso3 { get; init; }
        public string nome { get; init; }
        public string comex_id { get; init; }
    }

    public struct Estado
    {
        public string id { get; init; }
        public string nome { get; init; }
        public string sigla { get; init; }
        public int ibge_id { get; init; }
    }

    public struct Cidade
    {
        public string id { get; init; }
        public string nome { get; init; }
        public int ibge_id { get; init; }
        public int siafi_id { get; init; }
    }

    public struct InscricaoEstadual
    {
        public string inscricao_estadual { get; init; }
        public string regime { get; init; }
        public bool ativo { get; init; }
        /// <summary>
        /// Not nullable, so a missing estado yields a default Estado with null strings and ibge_id
        /// 0 rather than null.
        /// </summary>
        public Estado estado { get; init; }
    }

    public struct InscricaoSuframa
    {
        public string inscricao_suframa { get; init; }
        public bool ativo { get; init; }
    }

    public struct RegimeTributario
    {
        public string ano { get; init; }
        public string regime_tributario { get; init; }
        public string forma_de_tributacao { get; init; }
    }

    public struct SimplesNacional
    {
        public string simples { get; init; }
        public string data_opcao_simples { get; init; }
        public string data_exclusao_Simples { get; init; }

        public string mei { get; init; }
        public string data_opcao_mei { get; init; }
        public string data_exclusao_mei { get; init; }
    }

    public class GetDadosReceitaOptions
    {
        /// <summary>
        /// Tempo mínimo de espera antes da chamada da API.
        /// O delay será aplicado somente se a consulta não for encontrada no cache do BI.
        /// </summary>
        public int WaitMillisecondsBeforeCallAPI { get; set; }
    }

    public static class ReceitaServices
    {
        /// <summary>
        /// Returns the cached DadosReceita when there is one, otherwise the API result, otherwise
        /// null. Exceptions from GetFromAPI, and cancellation of the wait or the request, reach the
        /// caller instead of turning into null.
        /// </summary>
        public static async Task<DadosReceita?> GetDadosReceita(string cnpj, string token, GetDadosReceitaOptions options, CancellationToken ct)
        {
            // Checked before logging or any cache access, so an invalid cnpj never reaches the
            // repository.
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(cnpj);
            Log.Information($"[Consulta dados receita] Consultando CNPJ {cnpj}...");
            DadosReceita dadosReceitaCache = await GetFromCache(cnpj);

            if (dadosReceitaCache != null)
            {
                Log.Information($"[Consulta dados receita] CNPJ {cnpj} encontrado no cache.");
                return dadosReceitaCache;
            }

            // Aplica o delay somente quando for consultar a API
            if (options.WaitMillisecondsBeforeCallAPI > 0)
                await Task.Delay(options.WaitMillisecondsBeforeCallAPI, ct);

            // Example: with WaitMillisecondsBeforeCallAPI = 500, a cache hit returns at once,
            // while a miss waits 500 ms and then checks the token here. A value of zero or less
            // skips the wait, which also keeps a negative value out of Task.Delay. This check
            // still catches cancellation when no delay ran.
            ct.ThrowIfCancellationRequested();

            var dadosReceitaApi = await GetFromAPI(cnpj, token, ct);
            if (dadosReceitaApi != null)
            {
                Log.Information($"[Consulta dados receita] CNPJ {cnpj} encontrado na API.");
                // Awaited before returning, so if saving fails the exception propagates and the
                // caller gets no result even though the API answered.
                await SaveInCache(cnpj, dadosReceitaApi);
                return dadosReceitaApi;
            }

            Log.Information($"[Consulta dados receita] CNPJ {cnpj} não encontrado.");
            return null;
        }

        /// <summary>
        /// Returns null for a non-success HTTP status; otherwise it deserializes the body and
        /// converts it through DadosReceita.FromReceitaResponse. Any exception, cancellation
        /// included, is logged and rethrown.
        /// </summary>
        static async Task<DadosReceita?> GetFromAPI(string cnpj, string token, CancellationToken ct)
        {
            try
            {
                // The API gets the RemoveNonNumeric form of the cnpj, while the cache calls use
                // the string exactly as passed in.
                var cnpjSemMascaras = cnpj.RemoveNonNumeric();

                // A new HttpClient is created and disposed on each call.
                using (var http = new HttpClient())
                {
                    // Only the cnpj is URI-escaped; the token goes into the query string as given.
                    var url = Settings.Endereco($"https://comercial.cnpj.ws/cnpj/{Uri.EscapeDataString(cnpjSemMascaras)}?token={token}");
                    var response = await http.GetAsync(url, ct);
                    if (!response.IsSuccessStatusCode) return null;

                    // No cancellation token is passed to this read.
                    var responseStr = await response.Content.ReadAsStringAsync();
                    // Newtonsoft matches JSON keys to these property names without regard to case
                    // and ignores keys that have no matching property.
                    var receitaResponse = Newtonsoft.Json.JsonConvert.DeserializeObject<Services.Receita.ReceitaResponse>(responseStr);
                    var dadosReceita = DadosReceita.FromReceitaResponse(receitaResponse);

                    return dadosReceita;
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[API Receita]: Erro ao consultar CNPJ {cnpj}");
                // Rethrown with its original stack after logging, so callers still see the
                // failure.
                throw;
            }
        }

        static async Task SaveInCache(string cnpj, DadosReceita dadosReceita)
        {
            await ReceitaRepository.AddAsync(cnpj, dadosReceita);
        }

        /// <summary>
        /// Returns whatever the repository holds for this exact cnpj string; null counts as a miss
        /// and sends GetDadosReceita on to the API.
        /// </summary>
        static async Task<DadosReceita?> GetFromCache(string cnpj)
        {
            return await ReceitaRepository.GetAsync(cnpj);
        }
    }
}
