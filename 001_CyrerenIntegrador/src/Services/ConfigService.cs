/*
 * Reads one setting from the SQLite configuration file located through PastasPadrao, and throws
 * when no value exists.
 */
using Dapper;
using Cyreren.Core.Helpers;
using System;
using System.Data.SQLite;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Services
{
    public static class ConfigService
    {
        public static async Task<string> GetValraRenConfigValue(string fieldName)
        {
            string dbPath = PastasPadrao.GetCaminhoArquivoConfiguracoes();
            using (SQLiteConnection connection = new SQLiteConnection($"Data Source={dbPath};Version=3;"))
            {
                // A missing row or a NULL NM_VALOR gives null, which the ?? turns into an
                // exception; LIMIT 1 keeps duplicate NM_CAMPO rows from making
                // QuerySingleOrDefaultAsync throw.
                return await connection.QuerySingleOrDefaultAsync<string>("SELECT NM_VALOR FROM T_CONFIG Where NM_CAMPO = @fieldName LIMIT 1", new { fieldName })
                    ?? throw new Exception($"Valor não encontrado para o campo {fieldName}");
            }
        }
    }
}
