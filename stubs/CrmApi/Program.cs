// Stand-in for the company web API (crm-api.example, and the company hosts api-one/two/three.example,
// maps-service.example, online-maps.example, online-maps-api.example), served on one port of this
// machine. It does the work in memory and on files under the data folder (--data DIR); its licence and
// customer-validation answers always refuse. See README.md, "Stand-ins (stubs/)", for the data layout.
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Nodes;

var builder = WebApplication.CreateBuilder(args);
builder.Logging.SetMinimumLevel(LogLevel.Warning);
var app = builder.Build();

var store = new Store(Path.GetFullPath(app.Configuration["data"] ?? "crmapi-data"));
var tokens = new ConcurrentDictionary<string, (string Key, int UserId)>();

string Origin(HttpRequest r) => $"{r.Scheme}://{r.Host}";

// The user behind "Authorization: Bearer <token>", or null.
(string Key, JsonObject User)? Auth(HttpRequest r)
{
    var header = r.Headers.Authorization.ToString();
    if (!header.StartsWith("Bearer ") || !tokens.TryGetValue(header[7..].Trim(), out var t)) return null;
    var user = store.Users(t.Key).OfType<JsonObject>().FirstOrDefault(u => (int?)u["ID"] == t.UserId);
    return user == null ? null : (t.Key, user);
}

async Task<JsonNode?> Body(HttpRequest r)
{
    try { return await JsonNode.ParseAsync(r.Body); } catch (JsonException) { return null; }
}

// ---- Licence and customer validation: always refused ----
app.MapGet("/clientes/licenca/{key}", (string key) => Results.StatusCode(401));
app.MapGet("/clientes/{key}/licenca/{sistema}", (string key, string sistema) => Results.Text("Licença não autorizada", statusCode: 401));

// ---- Customer record (of the signed-in user) ----
app.MapGet("/clientes", (HttpRequest r) =>
{
    var a = Auth(r);
    return a == null ? Results.Unauthorized() : Results.Json(store.Cliente(a.Value.Key));
});
app.MapMethods("/clientes", ["PATCH"], async (HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    if (await Body(r) is not JsonObject patch) return Results.BadRequest();
    lock (store)
    {
        var cliente = store.Cliente(a.Value.Key);
        foreach (var campo in new[] { "UltimaAtualizacaoCloud", "UltimaAtualizacaoMobile" })
            if (patch[campo] != null) cliente[campo] = patch[campo]!.DeepClone();
        store.Write(store.ClientePath(a.Value.Key), cliente);
    }
    return Results.Ok();
});

// ---- Geolocation quota ----
app.MapGet("/clientes/{key}/geolocalizacoes", (string key) =>
{
    if (!store.Exists(key)) return Results.NotFound();
    lock (store)
    {
        var c = store.Cliente(key);
        return Results.Json(new JsonObject { ["ChaveGoogle"] = (string?)c["ChaveGoogle"] ?? "", ["LocalizacoesDisponiveis"] = Store.Disponiveis(c) });
    }
});
app.MapPost("/clientes/{key}/geolocalizacoes/{quantidade:int}", (string key, int quantidade) =>
{
    if (!store.Exists(key)) return Results.NotFound();
    lock (store)
    {
        var c = store.Cliente(key);
        if (quantidade < 0 || quantidade > Store.Disponiveis(c)) return Results.BadRequest("Geolocalizações insuficientes");
        var hoje = DateTime.Today.ToString("yyyy-MM-dd");
        var usadasHoje = (string?)c["GeolocalizacaoDataUso"] == hoje ? (int?)c["GeolocalizacaoUsadaHoje"] ?? 0 : 0;
        var daDiaria = Math.Min(quantidade, Math.Max(0, ((int?)c["GeolocalizacaoDiaria"] ?? 0) - usadasHoje));
        c["GeolocalizacaoDataUso"] = hoje;
        c["GeolocalizacaoUsadaHoje"] = usadasHoje + daDiaria;
        c["GeolocalizacaoInicialUtilizada"] = ((int?)c["GeolocalizacaoInicialUtilizada"] ?? 0) + quantidade - daDiaria;
        store.Write(store.ClientePath(key), c);
    }
    return Results.Ok();
});

// ---- Cloud database: status, link (back to this stand-in) and the file ----
app.MapGet("/clientes/{key}/database/5.0.0.0", (string key, HttpRequest r) =>
{
    var f = store.DatabaseFile(key);
    if (f == null) return Results.NotFound();
    return Results.Json(new JsonObject
    {
        ["fileName"] = f.Name,
        ["url"] = $"{Origin(r)}/arquivos/clientes/{Uri.EscapeDataString(key)}/{f.Name}",
        ["lastModifiedDate"] = f.LastWriteTimeUtc.ToString("yyyy-MM-ddTHH:mm:ss.fffZ"),
    });
});
app.MapGet("/clientes/{key}/database/link/5.0.0.0", (string key, HttpRequest r) =>
{
    var f = store.DatabaseFile(key);
    return f == null ? Results.NotFound() : Results.Text($"{Origin(r)}/arquivos/clientes/{Uri.EscapeDataString(key)}/{f.Name}");
});
app.MapGet("/arquivos/clientes/{key}/{nome}", (string key, string nome) =>
{
    var f = store.DatabaseFile(key);
    return f == null || f.Name != nome ? Results.NotFound() : Results.File(f.FullName, "application/zip");
});

// ---- Cloud administrator password ----
app.MapGet("/clientes/{key}/administracao/existeSenhaCadastrada", (string key) =>
    store.Exists(key) && !string.IsNullOrEmpty((string?)store.Cliente(key)["SenhaAdministrador"]) ? Results.Ok() : Results.NotFound());
app.MapGet("/clientes/{key}/administracao/validasenha/{senha}", (string key, string senha) =>
{
    if (!store.Exists(key)) return Results.NotFound();
    var atual = (string?)store.Cliente(key)["SenhaAdministrador"];
    return !string.IsNullOrEmpty(atual) && atual == senha ? Results.Ok() : Results.Unauthorized();
});
app.MapPost("/clientes/{key}/administracao/atualizaSenha/{senha}", (string key, string senha) =>
{
    if (!store.Exists(key)) return Results.NotFound();
    lock (store)
    {
        var c = store.Cliente(key);
        c["SenhaAdministrador"] = senha;
        store.Write(store.ClientePath(key), c);
    }
    return Results.Ok();
});

// ---- Users, sign-in and permissions ----
app.MapGet("/v3/clientes/usuarios/{login}/{senha}", (string login, string senha) =>
{
    lock (store)
    {
        foreach (var key in store.Keys())
        {
            var usuarios = store.Users(key);
            var u = usuarios.OfType<JsonObject>().FirstOrDefault(u =>
                (string.Equals((string?)u["Login"], login, StringComparison.OrdinalIgnoreCase) || string.Equals((string?)u["Email"], login, StringComparison.OrdinalIgnoreCase))
                && (string?)u["Senha"] == senha && ((bool?)u["Ativo"] ?? true));
            if (u == null) continue;
            var agora = DateTime.UtcNow.ToString("o");
            u["UltimoAcesso"] = agora;
            (u["Acessos"] as JsonArray ?? (JsonArray)(u["Acessos"] = new JsonArray())).Add(agora);
            store.Write(store.UsersPath(key), usuarios);
            var token = Convert.ToHexString(RandomNumberGenerator.GetBytes(24));
            tokens[token] = (key, (int)u["ID"]!);
            var resposta = Store.Publico(u, true);
            resposta["Token"] = token;
            resposta["Usuario"] = Store.Publico(u, false);
            resposta["Cliente"] = store.Cliente(key);
            return Results.Json(resposta);
        }
    }
    return Results.NotFound();
});
app.MapGet("/v3/clientes/usuarios", (HttpRequest r) =>
{
    var a = Auth(r);
    return a == null ? Results.Unauthorized() : Results.Json(new JsonArray(store.Users(a.Value.Key).OfType<JsonObject>().Select(u => (JsonNode)Store.Publico(u, false)).ToArray()));
});
app.MapGet("/v3/clientes/usuarios/completo", (HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    var usuarios = store.Users(a.Value.Key).OfType<JsonObject>().ToList();
    return Results.Json(new JsonArray(usuarios.Select(u => (JsonNode)Store.Completo(u, usuarios)).ToArray()));
});
app.MapGet("/v3/clientes/usuarios/{id:int}", (int id, HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    var usuarios = store.Users(a.Value.Key).OfType<JsonObject>().ToList();
    var u = usuarios.FirstOrDefault(u => (int?)u["ID"] == id);
    return u == null ? Results.NotFound() : Results.Json(Store.Completo(u, usuarios));
});
app.MapGet("/v2/clientes/usuarios/{id:int}/ultimoacesso", (int id, HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    var u = store.Users(a.Value.Key).OfType<JsonObject>().FirstOrDefault(u => (int?)u["ID"] == id);
    return u == null ? Results.NotFound() : Results.Json(u["UltimoAcesso"]?.DeepClone());
});
app.MapPost("/v3/clientes/usuarios", async (HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    if (await Body(r) is not JsonObject novo) return Results.BadRequest();
    lock (store)
    {
        var key = a.Value.Key;
        var usuarios = store.Users(key);
        var email = (string?)novo["Email"] ?? (string?)novo["Login"];
        if (usuarios.OfType<JsonObject>().Any(u => string.Equals((string?)u["Email"], email, StringComparison.OrdinalIgnoreCase)))
            return Results.Conflict("Já existe um usuário com este e-mail");
        var restricao = (int?)store.Cliente(key)["RestricaoUsuarios"] ?? 0;
        if (restricao > 0 && usuarios.Count >= restricao) return Results.BadRequest("Limite de usuários atingido");
        novo["ID"] = Store.NextId(usuarios);
        novo["ClienteID"] = (int?)store.Cliente(key)["ID"] ?? 0;
        novo["Ativo"] ??= true;
        Store.EmConjuntos(novo);
        usuarios.Add(novo);
        store.Write(store.UsersPath(key), usuarios);
        return Results.Json(Store.Completo(novo, usuarios.OfType<JsonObject>().ToList()));
    }
});
app.MapPut("/v3/clientes/usuarios/{id:int}", async (int id, HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    if (await Body(r) is not JsonObject dados) return Results.BadRequest();
    lock (store)
    {
        var usuarios = store.Users(a.Value.Key);
        if (usuarios.OfType<JsonObject>().FirstOrDefault(u => (int?)u["ID"] == id) is not JsonObject u) return Results.NotFound();
        foreach (var (campo, valor) in dados.ToList())
            if (campo is not ("ID" or "ClienteID") && !(campo == "Senha" && string.IsNullOrEmpty((string?)valor))) u[campo] = valor?.DeepClone();
        Store.EmConjuntos(u);
        store.Write(store.UsersPath(a.Value.Key), usuarios);
        return Results.Json(Store.Completo(u, usuarios.OfType<JsonObject>().ToList()));
    }
});
app.MapDelete("/v3/clientes/usuarios/{id:int}", (int id, HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    lock (store)
    {
        var usuarios = store.Users(a.Value.Key);
        var u = usuarios.OfType<JsonObject>().FirstOrDefault(u => (int?)u["ID"] == id);
        if (u == null) return Results.NotFound();
        usuarios.Remove(u);
        store.Write(store.UsersPath(a.Value.Key), usuarios);
    }
    return Results.Ok();
});
app.MapGet("/clientes/usuarios/count", (HttpRequest r) =>
{
    var a = Auth(r);
    return a == null ? Results.Unauthorized() : Results.Text(store.Users(a.Value.Key).OfType<JsonObject>().Count(u => (bool?)u["Ativo"] ?? true).ToString());
});
// Buying more users is billing: the stand-in answers unpaid.
app.MapPost("/clientes/usuarios/contratar/{usuarios:int}", (int usuarios, HttpRequest r) =>
    Auth(r) == null ? Results.Unauthorized() : Results.Text("Contratação não disponível", statusCode: 402));
app.MapPost("/v2/clientes/usuarios/relatoriousabilidade", async (HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    var corpo = await Body(r);
    var inicio = corpo?["dataInicial"]?.GetValue<DateTime>() ?? DateTime.MinValue;
    var fim = corpo?["dataFinal"]?.GetValue<DateTime>() ?? DateTime.MaxValue;
    var itens = store.Users(a.Value.Key).OfType<JsonObject>().Select(u =>
    {
        var acessos = (u["Acessos"] as JsonArray ?? []).Select(x => x!.GetValue<DateTime>()).Where(d => d >= inicio && d <= fim).ToList();
        return (JsonNode)new JsonObject
        {
            ["ID"] = (int?)u["ID"], ["Nome"] = (string?)u["Nome"], ["Email"] = (string?)u["Email"],
            ["Acessos"] = acessos.Count, ["UltimoAcesso"] = u["UltimoAcesso"]?.DeepClone() ?? DateTime.MinValue.ToString("o"),
        };
    });
    return Results.Json(new JsonArray(itens.ToArray()));
});

// ---- Telemetry ----
app.MapPost("/v2/telemetrias", async (HttpRequest r) =>
{
    if (await Body(r) is not JsonObject req || req["Eventos"] is not JsonArray eventos) return Results.BadRequest();
    var a = Auth(r);
    lock (store)
    {
        var path = Path.Combine(store.Root, "telemetrias.json");
        var todas = store.ReadArray(path);
        foreach (var e in eventos.OfType<JsonObject>())
            todas.Add(new JsonObject
            {
                ["ID"] = Store.NextId(todas),
                ["ClienteID"] = a == null ? 0 : (int?)store.Cliente(a.Value.Key)["ID"] ?? 0,
                ["TipoEvento"] = e["TipoEvento"]?.DeepClone(),
                ["Descricao"] = (string?)e["Descricao"] ?? "",
                ["Data"] = (e["Data"]?.GetValue<DateTime>() ?? DateTime.Today).ToString("yyyy-MM-dd"),
                ["Sistema"] = req["Sistema"]?.DeepClone(),
                ["GuidUsuario"] = (string?)req["Dispositivo"]?["Guid"] ?? "",
                ["Versao"] = (string?)e["Versao"] ?? "",
            });
        store.Write(path, todas);
    }
    return Results.Ok();
});
app.MapGet("/v2/telemetrias", (string? guidUsuario) =>
    Results.Json(new JsonArray(store.ReadArray(Path.Combine(store.Root, "telemetrias.json"))
        .Where(t => guidUsuario == null || (string?)t!["GuidUsuario"] == guidUsuario).Select(t => t!.DeepClone()).ToArray())));

// ---- Goals (metas) and customer notes (observacaoCliente) of the signed-in user's customer ----
app.MapGet("/v2/metas", (HttpRequest r) =>
{
    var a = Auth(r);
    return a == null ? Results.Unauthorized() : Results.Json(store.ReadArray(store.CustomerFile(a.Value.Key, "metas.json")));
});
foreach (var segmentacao in new[] { "simples", "filtros", "usuarios" })
    app.MapPost($"/v2/metas/{segmentacao}", (HttpRequest r) => AddTo(r, "metas.json", null));
app.MapDelete("/v2/metas/{id:int}", (int id, HttpRequest r) => RemoveFrom(r, "metas.json", id, false));

app.MapGet("/observacaoCliente/{id:int}", (int id, HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    var o = Notas(a.Value).FirstOrDefault(o => (int?)o["ID"] == id);
    return o == null ? Results.NotFound() : Results.Json(o);
});
// A route value keeps the escaped "/" (%2F) of a formatted CNPJ; the notes hold it unescaped. Each note
// carries its author (Autor: the user who wrote it), by which the program lets only the author edit it.
app.MapGet("/observacaoCliente/cnpj/{cnpj}", (string cnpj, HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    var usuarios = store.Users(a.Value.Key).OfType<JsonObject>().ToList();
    return Results.Json(new JsonArray(Notas(a.Value).Where(o => (string?)o["CNPJ"] == Uri.UnescapeDataString(cnpj)).Select(o =>
    {
        var nota = (JsonObject)o.DeepClone();
        var autor = usuarios.FirstOrDefault(u => (int?)u["ID"] == (int?)o["UsuarioClienteID"]);
        nota["Autor"] = autor == null ? null : new JsonObject { ["UsuarioId"] = (int?)autor["ID"], ["Nome"] = (string?)autor["Nome"], ["Email"] = (string?)autor["Email"] };
        return (JsonNode)nota;
    }).ToArray()));
});
app.MapGet("/observacaoCliente/count/{cnpj}", (string cnpj, HttpRequest r) =>
{
    var a = Auth(r);
    return a == null ? Results.Unauthorized() : Results.Json(Notas(a.Value).Count(o => (string?)o["CNPJ"] == Uri.UnescapeDataString(cnpj)));
});
app.MapPost("/observacaoCliente", (HttpRequest r) => AddTo(r, "observacoes.json", "UsuarioClienteID"));
app.MapPut("/observacaoCliente", async (HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    if (await Body(r) is not JsonObject nova) return Results.BadRequest();
    lock (store)
    {
        var path = store.CustomerFile(a.Value.Key, "observacoes.json");
        var lista = store.ReadArray(path);
        var o = lista.OfType<JsonObject>().FirstOrDefault(o => (int?)o["ID"] == (int?)nova["ID"]);
        if (o == null) return Results.NotFound();
        if ((int?)o["UsuarioClienteID"] != (int?)a.Value.User["ID"]) return Results.StatusCode(403);
        foreach (var campo in new[] { "Observacao", "Privado", "Data", "CNPJ" }) o[campo] = nova[campo]?.DeepClone();
        store.Write(path, lista);
        return Results.Json(o);
    }
});
app.MapDelete("/observacaoCliente/{id:int}", (int id, HttpRequest r) => RemoveFrom(r, "observacoes.json", id, true));

// ---- Password reset: a code e-mailed to the user (stored under DATA/emails), then code and new password ----
var codigosSenha = new ConcurrentDictionary<string, string>();
app.MapPost("/v3/clientes/usuarios/senha/codigo", async (HttpRequest r) =>
{
    if (await Body(r) is not JsonObject corpo || (string?)corpo["ChaveLicenca"] is not string key || (string?)corpo["Email"] is not string email) return Results.BadRequest();
    if (!store.Users(key).OfType<JsonObject>().Any(u => string.Equals((string?)u["Email"], email, StringComparison.OrdinalIgnoreCase)))
        return Results.NotFound("Usuário não encontrado");
    var codigo = RandomNumberGenerator.GetInt32(100000, 1000000).ToString();
    codigosSenha[key + "|" + email.ToLowerInvariant()] = codigo;
    store.Save("emails", "codigosenha", new JsonObject { ["Email"] = email, ["Codigo"] = codigo }.ToJsonString());
    return Results.Ok();
});
app.MapPut("/v3/clientes/usuarios/senha", async (HttpRequest r) =>
{
    if (await Body(r) is not JsonObject corpo || (string?)corpo["ChaveLicenca"] is not string key || (string?)corpo["Email"] is not string email) return Results.BadRequest();
    if (!codigosSenha.TryGetValue(key + "|" + email.ToLowerInvariant(), out var codigo) || codigo != (string?)corpo["Codigo"])
        return Results.BadRequest("Código inválido");
    lock (store)
    {
        var usuarios = store.Users(key);
        if (usuarios.OfType<JsonObject>().FirstOrDefault(u => string.Equals((string?)u["Email"], email, StringComparison.OrdinalIgnoreCase)) is not JsonObject u) return Results.NotFound();
        u["Senha"] = (string?)corpo["Senha"];
        store.Write(store.UsersPath(key), usuarios);
    }
    codigosSenha.TryRemove(key + "|" + email.ToLowerInvariant(), out _);
    return Results.Ok();
});

// ---- E-mail sends (stored as files under DATA/emails) ----
foreach (var tipo in new[] { "mapa", "relatorio", "errointegracaogeral", "errointegracaodados" })
    app.MapPost($"/email/{tipo}", async (HttpRequest r) => await Guarda(r, "emails", tipo));
app.MapPost("/v2/clientes/usuarios/EmailDadosAcesso", async (HttpRequest r) =>
    Auth(r) == null ? Results.Unauthorized() : await Guarda(r, "emails", "dadosacesso"));

// ---- Requests and messages (stored as files under DATA/mensagens) ----
app.MapPost("/clientes/sugestao", async (HttpRequest r) => await Guarda(r, "mensagens", "sugestao"));
app.MapPost("/clientes/solicitarPeriodoGratis", async (HttpRequest r) => await Guarda(r, "mensagens", "periodogratis"));
app.MapPost("/telemetrias/novousuario", async (HttpRequest r) => await Guarda(r, "mensagens", "novousuario"));
app.MapGet("/clientes/SolicitarOrcamentoPlanoIndustria", (HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    store.Save("mensagens", "orcamentoplanoindustria", new JsonObject { ["Chave"] = a.Value.Key, ["Usuario"] = (int?)a.Value.User["ID"] }.ToJsonString());
    return Results.Ok();
});
// Place ids come from Google, which the stand-in does not reach: every lookup is "not found".
app.MapPost("/googleplacecliente", (HttpRequest r) => Auth(r) == null ? Results.Unauthorized() : Results.NotFound());

// ---- Uploads: mobile databases and log files (stored as files) ----
app.MapPost("/v2/migration/{key}", async (string key, HttpRequest r) =>
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    if (a.Value.Key != key) return Results.StatusCode(403);
    return await GuardaArquivos(r, Path.Combine("mobile", key), "file");
});
app.MapPost("/manutencao/log", async (HttpRequest r) =>
{
    var a = Auth(r);
    return a == null ? Results.Unauthorized() : await GuardaArquivos(r, Path.Combine("logs", a.Value.Key), "files");
});

// ---- Online maps: a POST stores the items and answers the map's id; a GET returns them ----
foreach (var rota in new[] { "/inatividade/cidades/{guid}", "/inatividade/clientes/{guid}", "/curvaabc/{guid}", "/calorV2/{guid}" })
    app.MapGet(rota, (string guid) => Mapa(guid));
app.MapGet("/representantesv2/index.html", (string mapa) => Mapa(mapa));
foreach (var rota in new[] { "/inatividade/cidades/{guid}", "/inatividade/clientes/{guid}", "/curvaabc/{guid}", "/calorV2/{guid}/{formato}/{tipo}", "/representantes/v2/{guid}" })
    app.MapPost(rota, async (string guid, HttpRequest r) =>
    {
        if (await Body(r) is not JsonArray itens) return Results.BadRequest();
        var id = Guid.NewGuid().ToString();
        store.Write(Path.Combine(store.Root, "mapas", id + ".json"), new JsonObject { ["Rota"] = r.Path.Value, ["Cliente"] = guid, ["Itens"] = itens });
        return Results.Text(id);
    });

// ---- Program updates: DATA/atualizacao/versao.txt names the version of DATA/atualizacao/Cyreren.exe ----
app.MapGet("/atualizacao/verifica/{versao}", (string versao, HttpRequest r) =>
{
    var pasta = Path.Combine(store.Root, "atualizacao");
    var exe = Path.Combine(pasta, "Cyreren.exe");
    if (!File.Exists(exe) || !Version.TryParse(File.ReadAllText(Path.Combine(pasta, "versao.txt")).Trim(), out var nova)
        || !Version.TryParse(versao, out var atual) || nova <= atual) return Results.NotFound();
    using var fs = File.OpenRead(exe);
    return Results.Json(new JsonObject
    {
        ["URL"] = $"{Origin(r)}/arquivos/atualizacao/Cyreren.exe",
        ["Versao"] = nova.ToString(),
        ["CheckSum"] = Convert.ToHexString(MD5.HashData(fs)).ToLowerInvariant(),
    });
});
app.MapGet("/arquivos/atualizacao/Cyreren.exe", () =>
{
    var exe = Path.Combine(store.Root, "atualizacao", "Cyreren.exe");
    return File.Exists(exe) ? Results.File(exe, "application/octet-stream") : Results.NotFound();
});

app.Run();

// Notes visible to the user: all public ones and the user's own private ones.
IEnumerable<JsonObject> Notas((string Key, JsonObject User) a) =>
    store.ReadArray(store.CustomerFile(a.Key, "observacoes.json")).OfType<JsonObject>()
        .Where(o => !((bool?)o["Privado"] ?? false) || (int?)o["UsuarioClienteID"] == (int?)a.User["ID"]);

async Task<IResult> AddTo(HttpRequest r, string arquivo, string? campoAutor)
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    if (await Body(r) is not JsonObject novo) return Results.BadRequest();
    lock (store)
    {
        var path = store.CustomerFile(a.Value.Key, arquivo);
        var lista = store.ReadArray(path);
        novo["ID"] = Store.NextId(lista);
        if (campoAutor != null) novo[campoAutor] = (int?)a.Value.User["ID"];
        lista.Add(novo);
        store.Write(path, lista);
        return Results.Json(novo);
    }
}

IResult RemoveFrom(HttpRequest r, string arquivo, int id, bool soDoAutor)
{
    var a = Auth(r);
    if (a == null) return Results.Unauthorized();
    lock (store)
    {
        var path = store.CustomerFile(a.Value.Key, arquivo);
        var lista = store.ReadArray(path);
        var item = lista.OfType<JsonObject>().FirstOrDefault(o => (int?)o["ID"] == id);
        if (item == null) return Results.NotFound();
        if (soDoAutor && (int?)item["UsuarioClienteID"] != (int?)a.Value.User["ID"]) return Results.StatusCode(403);
        lista.Remove(item);
        store.Write(path, lista);
    }
    return Results.Ok();
}

async Task<IResult> Guarda(HttpRequest r, string pasta, string tipo)
{
    if (await Body(r) is not JsonObject corpo) return Results.BadRequest();
    store.Save(pasta, tipo, corpo.ToJsonString(new JsonSerializerOptions { WriteIndented = true }));
    return Results.Ok();
}

async Task<IResult> GuardaArquivos(HttpRequest r, string pasta, string campo)
{
    if (!r.HasFormContentType) return Results.BadRequest();
    var form = await r.ReadFormAsync();
    var arquivos = form.Files.GetFiles(campo);
    if (arquivos.Count == 0) return Results.BadRequest("Nenhum arquivo enviado");
    var destino = Directory.CreateDirectory(Path.Combine(store.Root, pasta)).FullName;
    foreach (var f in arquivos)
    {
        using var fs = File.Create(Path.Combine(destino, $"{DateTime.UtcNow:yyyyMMddHHmmssfff}-{Path.GetFileName(f.FileName)}"));
        await f.CopyToAsync(fs);
    }
    return Results.Ok();
}

IResult Mapa(string guid)
{
    var path = Path.Combine(store.Root, "mapas", Path.GetFileName(guid) + ".json");
    return File.Exists(path) ? Results.Text(File.ReadAllText(path), "application/json") : Results.NotFound();
}

// Files under the data folder. A customer is the folder DATA/clientes/{licence key}.
class Store(string root)
{
    public string Root { get; } = Directory.CreateDirectory(root).FullName;

    static bool Valida(string key) => key.Length > 0 && key == Path.GetFileName(key) && key is not ("." or "..");

    public string Pasta(string key) => Valida(key) ? Path.Combine(Root, "clientes", key) : throw new BadHttpRequestException("Chave inválida");
    public bool Exists(string key) => Valida(key) && Directory.Exists(Pasta(key));
    public IEnumerable<string> Keys() => Directory.Exists(Path.Combine(Root, "clientes"))
        ? Directory.GetDirectories(Path.Combine(Root, "clientes")).Select(Path.GetFileName).OfType<string>() : [];
    public string ClientePath(string key) => Path.Combine(Pasta(key), "cliente.json");
    public string UsersPath(string key) => Path.Combine(Pasta(key), "usuarios.json");
    public string CustomerFile(string key, string name) => Path.Combine(Pasta(key), name);

    // The customer record; the licence key is the folder's name.
    public JsonObject Cliente(string key)
    {
        var c = File.Exists(ClientePath(key)) ? JsonNode.Parse(File.ReadAllText(ClientePath(key))) as JsonObject ?? [] : [];
        c["ChaveLicenca"] = key;
        return c;
    }

    public JsonArray Users(string key) => Exists(key) ? ReadArray(UsersPath(key)) : [];

    public FileInfo? DatabaseFile(string key)
    {
        if (!Exists(key)) return null;
        var f = new FileInfo(Path.Combine(Pasta(key), "database.zip"));
        return f.Exists ? f : null;
    }

    public JsonArray ReadArray(string path) => File.Exists(path) ? JsonNode.Parse(File.ReadAllText(path)) as JsonArray ?? [] : [];

    public void Write(string path, JsonNode node)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        File.WriteAllText(path, node.ToJsonString(new JsonSerializerOptions { WriteIndented = true }));
    }

    public void Save(string pasta, string tipo, string conteudo)
    {
        var destino = Directory.CreateDirectory(Path.Combine(Root, pasta)).FullName;
        File.WriteAllText(Path.Combine(destino, $"{DateTime.UtcNow:yyyyMMddHHmmssfff}-{tipo}-{Guid.NewGuid():N}.json"), conteudo);
    }

    public static int NextId(JsonArray lista) => lista.OfType<JsonObject>().Select(o => (int?)o["ID"] ?? 0).DefaultIfEmpty(0).Max() + 1;

    public static int Disponiveis(JsonObject c)
    {
        var inicial = Math.Max(0, ((int?)c["GeolocalizacaoInicial"] ?? 0) - ((int?)c["GeolocalizacaoInicialUtilizada"] ?? 0));
        var usadasHoje = (string?)c["GeolocalizacaoDataUso"] == DateTime.Today.ToString("yyyy-MM-dd") ? (int?)c["GeolocalizacaoUsadaHoje"] ?? 0 : 0;
        return inicial + Math.Max(0, ((int?)c["GeolocalizacaoDiaria"] ?? 0) - usadasHoje);
    }

    // Requests send Permissoes flat (type and value pairs); users keep them as permission sets.
    public static void EmConjuntos(JsonObject u)
    {
        if (u["Permissoes"] is JsonArray lista && lista.Count > 0 && lista.All(p => p is JsonObject))
            u["Permissoes"] = new JsonArray(new JsonArray(lista.Select(p => p!.DeepClone()).ToArray()));
    }

    // A user as answered: no password nor access log; permissions only when asked.
    public static JsonObject Publico(JsonObject u, bool permissoes)
    {
        var copia = (JsonObject)u.DeepClone();
        copia.Remove("Senha");
        copia.Remove("Acessos");
        if (!permissoes) copia.Remove("Permissoes");
        else copia["Permissoes"] ??= new JsonArray();
        return copia;
    }

    // A user with permissions and team (Equipe holds the team members' IDs).
    public static JsonObject Completo(JsonObject u, List<JsonObject> todos)
    {
        var c = Publico(u, true);
        var ids = (u["Equipe"] as JsonArray ?? []).Select(x => x is JsonValue v && v.TryGetValue<int>(out var i) ? i : (int?)x?["ID"]).ToHashSet();
        c["Equipe"] = new JsonArray(todos.Where(o => ids.Contains((int?)o["ID"])).Select(o => (JsonNode)Publico(o, false)).ToArray());
        return c;
    }
}
