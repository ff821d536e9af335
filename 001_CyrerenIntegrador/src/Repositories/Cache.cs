/*
 * Keeps a local SQLite cache of customer coordinates keyed by CNPJ. CreateCacheIfNotExists builds
 * the database file and its Geolocalizacao table when the file is missing, and should run before
 * the reads, because both GetAll overloads throw when the file is absent. The Update overloads
 * upsert coordinates stamped with the current date, skipping entries whose latitude and longitude
 * are both blank or "0". Each operation takes its own connection from the Connection property and
 * disposes of it at the end.
 */
using Dapper;
using Cyreren.Integrador.Configurations;
using Cyreren.Integrador.Helpers;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Repositories
{
    /// <summary>
    /// Row of the Geolocalizacao table as Dapper maps it; coordinates stay as text, and
    /// DataAtualizacao is the date of the last upsert.
    /// </summary>
    public class CacheGeolocalizacao
    {
        public string CNPJ { get; set; }
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        public DateTime DataAtualizacao { get; set; }
    }

    public class ClienteLocalizacao
    {
        public string CNPJ { get; set; }
        public string Latitude { get; set; }
        public string Longitude { get; set; }
    }
    public class CacheGeolocalizacoesRepository
    {
        private readonly string _cacheFile;
        private readonly string _connectionString;

        /// <summary>
        /// Every access builds a new, unopened connection, so callers wrap it in using; Dapper
        /// opens a closed connection itself for a query and closes it afterwards.
        /// </summary>
        private SQLiteConnection Connection => new SQLiteConnection(_connectionString);

        public CacheGeolocalizacoesRepository(string cacheDirectory)
        {
            _cacheFile = GetCachePath(cacheDirectory);
            _connectionString = $"Data Source={_cacheFile};Version=3;";
        }

        public string GetCachePath(string directory)
        {
            return Path.Combine(directory, Parameters.NOME_BANCO_CACHE_GEOLOCALIZACOES);
        }

        private bool ExistsCacheDatabase()
        {
            return File.Exists(_cacheFile);
        }

        public async Task<IEnumerable<CacheGeolocalizacao>> GetAll()
        {
            if (!ExistsCacheDatabase())
            {
                throw new Exception("Arquivo de cache não encontrado");
            }
            using (var connection = Connection)
            {
                var sql = "SELECT * FROM Geolocalizacao";
                return await connection.QueryAsync<CacheGeolocalizacao>(sql);
            }
        }

        public async Task<IEnumerable<CacheGeolocalizacao>> GetAll(string[] cnpjs)
        {
            if (!ExistsCacheDatabase())
            {
                throw new Exception("Arquivo de cache não encontrado");
            }
            using (var connection = Connection)
            {
                var sql = "SELECT * FROM Geolocalizacao Where CNPJ IN @Cnpjs";
                // Dapper expands the array into one parameter per CNPJ for the IN list;
                // apostrophes are stripped first, so "12'3" is matched as "123". A null array
                // throws from Select before any query runs.
                return await connection.QueryAsync<CacheGeolocalizacao>(sql, new { Cnpjs = cnpjs.Select(x => x.Replace("'", "")).ToArray() });
            }
        }

        public void CreateCacheIfNotExists()
        {

            void CreateTable()
            {
                using (var connection = Connection)
                {
                    connection.Open();
                    var command = connection.CreateCommand();
                    // CNPJ is the primary key, which lets the INSERT OR REPLACE in Update
                    // overwrite an existing customer's row instead of adding a second one.
                    command.CommandText = "CREATE TABLE Geolocalizacao (CNPJ VARCHAR(20) Primary Key, Latitude VARCHAR(30), Longitude VARCHAR(30), DataAtualizacao Date)";
                    command.ExecuteNonQuery();
                    connection.Close();
                }
            }

            // Only the file is checked: an existing file is assumed to hold the table, and opening
            // a connection to a missing file is what creates it.
            if (File.Exists(_cacheFile)) return;

            Serilog.Log.Information("[Criar cache de geolocalização]: Cache local não encontrado, criando...");

            try
            {
                CreateTable();
                Serilog.Log.Information("[Criar cache de geolocalização]: Cache criado com sucesso em " + _cacheFile);
            }
            catch (Exception e)
            {
                Serilog.Log.Error(e, "[Criar cache de geolocalização]: Erro");
                throw;
            }
        }

        public async Task Update(ClienteLocalizacao clienteLocalizacao)
        {
            if (clienteLocalizacao == null) throw new ArgumentNullException(nameof(clienteLocalizacao));

            // Returns early only when both coordinates are "" or "0"; one usable value is enough,
            // so ("0", "-46.6") is still stored.
            if (clienteLocalizacao.Latitude == "" || clienteLocalizacao.Latitude == "0")
            {
                if (clienteLocalizacao.Longitude == "" || clienteLocalizacao.Longitude == "0")
                    return;
            }
            using (var connection = Connection)
            {
                var sql = 
                    "INSERT OR REPLACE INTO Geolocalizacao (CNPJ, Latitude, Longitude, DataAtualizacao) " +
                    "VALUES (@CNPJ, @Latitude, @Longitude, DATE('now'))";
                await connection.ExecuteAsync(sql, clienteLocalizacao);
                
                connection.Close();
            }
        }

        public async Task Update(IEnumerable<ClienteLocalizacao> clientesLocalizacoes)
        {
            using (var connection = Connection)
            {
                // Filtrar itens onde Latitude ou Longitude são diferentes de "" e "0"
                var filteredClientes = clientesLocalizacoes.Where(x => 
                    (x.Latitude != "" && x.Latitude != "0") || (x.Longitude != "" && x.Longitude != "0"));

                var sql =
                    "INSERT OR REPLACE INTO Geolocalizacao (CNPJ, Latitude, Longitude, DataAtualizacao) " +
                    "VALUES (@CNPJ, @Latitude, @Longitude, DATE('now'))";
                await connection.ExecuteTransactionAsync(sql, filteredClientes);

                connection.Close();
            }
        }
    }
}
