/*
 * Caches registry contact data per tax id in one JSON file. Each call reads the whole file, and
 * AddAsync rewrites it, under one shared semaphore so reads and writes never interleave within the
 * process.
 */
using System.IO;
using Newtonsoft.Json;
using ValraRen.Services.Receita;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato;

namespace ValraRen.Repositories;

/// <summary>
/// Registry lookups already made, by tax id, kept in a JSON file of the program's data folder.
/// </summary>
public static class ReceitaRepository
{
    /// <summary>
    /// Single-slot semaphore: async callers wait for it instead of blocking a thread.
    /// </summary>
    static readonly SemaphoreSlim _lock = new(1, 1);

    static string Caminho => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cyreren", "Mapas", "receita.json");

    public static async Task AddAsync(string cnpj, DadosReceita dadosReceita)
    {
        await _lock.WaitAsync();
        try
        {
            var itens = await LerAsync();
            // Removing any entry with the same tax id first keeps one entry per tax id, the newest
            // replacing the old.
            itens.RemoveAll(x => x.Cnpj == cnpj);
            itens.Add(new ReceitaCacheItem { Cnpj = cnpj, DadosReceita = dadosReceita, DataAtualizacao = DateOnly.FromDateTime(DateTime.Today) });
            Directory.CreateDirectory(Path.GetDirectoryName(Caminho)!);
            await File.WriteAllTextAsync(Caminho, JsonConvert.SerializeObject(itens));
        }
        finally
        {
            _lock.Release();
        }
    }

    public static async Task<DadosReceita?> GetAsync(string cnpj)
    {
        await _lock.WaitAsync();
        try
        {
            return (await LerAsync()).FirstOrDefault(x => x.Cnpj == cnpj)?.DadosReceita;
        }
        finally
        {
            _lock.Release();
        }
    }

    /// <summary>
    /// A missing file, or JSON that deserializes to null, gives an empty list; callers must hold
    /// the lock.
    /// </summary>
    static async Task<List<ReceitaCacheItem>> LerAsync() =>
        File.Exists(Caminho)
            ? JsonConvert.DeserializeObject<List<ReceitaCacheItem>>(await File.ReadAllTextAsync(Caminho)) ?? []
            : [];
}
