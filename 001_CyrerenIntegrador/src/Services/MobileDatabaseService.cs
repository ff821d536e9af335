/*
 * Builds a per-user filtered copy of a desktop SQLite database, compresses it and posts it to the
 * mobile API. CreateAndUploadMobileDatabase copies the source file into the shared temporary
 * folder under a random name and opens a connection to that copy. It then applies permissions in
 * one transaction, adds an index and a cache setting, optimizes, compresses and uploads, and
 * finally deletes both temporary files. ApplyPermissions first creates UsuarioValorPermissao and
 * one link table per data table, then fetches the users with the token and writes their value
 * flags before their data rows. That order matters, because every link table references
 * UsuarioValorPermissao and the per-user inserts depend on a temporary table that lives only on
 * the open connection.
 */
using Dapper;
using Newtonsoft.Json;
using Cyreren.Integrador.Configurations;
using Cyreren.Integrador.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Cyreren.Core.API;
using Cyreren.Core.Helpers;
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Services
{
    /// <summary>
    /// Holds no mutable state besides the folder path. Every method receives the connection it
    /// works on, so the caller decides which database each step touches and whether it starts open
    /// or closed.
    /// </summary>
    public static class MobileDatabaseService
    {
        /// <summary>
        /// Resolved once, when the class is first used, and shared by the clone step and the
        /// compression step. Both temporary files therefore land in the same folder, which the
        /// finally block of CreateAndUploadMobileDatabase cleans.
        /// </summary>
        private static readonly string TemporaryPath = PastasPadrao.GetPastaTemporaria();

        /// <summary>
        /// Runs the whole pipeline against a copy of databasePath. The token serves twice, to fetch
        /// the users and as the bearer header of the upload. The licenseKey also serves twice, to
        /// build the connection string and as the last segment of the upload URL. Any failure is
        /// logged and rethrown, so the caller receives the original exception after the temporary
        /// files are removed.
        /// </summary>
        public static async Task CreateAndUploadMobileDatabase(string databasePath, string token, string licenseKey)
        {
            Serilog.Log.Information("[Cria banco mobile]: Iniciando...");

            // Both paths start as null so the finally block can tell which files were actually
            // created. If the copy itself fails, both stay null and nothing is deleted.
            string newFilePath = null;
            string compactedFilePath = null;
            try
            {
                // Every later step writes to this copy, so the permission tables, the index and
                // the optimization never touch the desktop file at databasePath.
                newFilePath = BackupDesktopDatabase();

                var connectionString = DatabaseHelpers.GetConnectionString(newFilePath, licenseKey);
                using (var connection = new SQLiteConnection(connectionString))
                {
                    // Must come first. It opens the connection if needed, creates and fills every
                    // permission table inside one transaction, commits, and then always closes the
                    // connection in its finally block.
                    await ApplyPermissions(connection, token);

                    // Called after ApplyPermissions has closed the connection. Dapper opens a
                    // closed connection for the duration of each call and closes it again
                    // afterwards.
                    await BuildDatabaseIndices(connection);

                    // Runs on the copy that already holds the permission tables and the index, so
                    // whatever it changes ends up in the file that gets compressed.
                    await connection.OptimizeDatabase();

                    // The returned path is stored in the outer variable rather than a local one.
                    // That way the finally block deletes the compressed file even when the upload
                    // after it fails.
                    compactedFilePath = await CompactDatabase(newFilePath);

                    // Sends the compressed file, not the .db copy. On a non-success status an
                    // exception is thrown, and both temporary files are still removed by the
                    // finally block.
                    await UploadDatabase(compactedFilePath, token);
                }

                Serilog.Log.Information("[Cria banco mobile]: Finalizado");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Cria banco mobile]: Erro");
                throw;
            }
            finally
            {
                // Runs on success and failure alike. The File.Exists checks let cleanup go on when
                // a step failed before it created its file.
                if (newFilePath != null && File.Exists(newFilePath))
                {
                    File.Delete(newFilePath);
                }

                if (compactedFilePath != null && File.Exists(compactedFilePath))
                {
                    File.Delete(compactedFilePath);
                }
            }

            #region Métodos locais
            // Returns the full path of the copy. An IO error is logged under its own tag and
            // rethrown, so the outer catch logs it a second time before it reaches the caller.
            string BackupDesktopDatabase()
            {
                Serilog.Log.Information("[Clona banco]: Iniciando...");

                try
                {
                    // A fresh GUID name keeps repeated or overlapping runs from colliding in the
                    // shared folder. File.Copy is called without the overwrite flag, so an
                    // existing file with the same name would make it throw.
                    var newDatabaseFileName = $"{Guid.NewGuid()}.db";
                    var newDatabaseFilePath = Path.Combine(TemporaryPath, newDatabaseFileName);

                    File.Copy(databasePath, newDatabaseFilePath);
                    Serilog.Log.Information($"[Clona banco]: Novo banco temporário criado em {newDatabaseFilePath}");

                    return newDatabaseFilePath;
                }
                catch (Exception ex)
                {
                    Serilog.Log.Error(ex, "[Clona banco]: Erro");
                    throw;
                }
            }

            // A local function whose parameters shadow the outer compactedFilePath and token. It
            // reads licenseKey straight from the enclosing method to build the URL.
            async Task UploadDatabase(string compactedFilePath, string token)
            {
                Serilog.Log.Information("[Upload]: Iniciando upload...");

                try
                {
                    // The whole compressed database goes out in a single POST, hence the 20-minute
                    // limit. When HttpClient exceeds its Timeout it throws TaskCanceledException,
                    // which the catch below logs and rethrows.
                    using var http = new HttpClient { Timeout = TimeSpan.FromMinutes(20) };
                    using var content = new MultipartFormDataContent();
                    // The file travels as the multipart field "file", carrying the compressed
                    // file's own name. A server reading that field by name depends on the "file"
                    // key staying unchanged.
                    var fileStream = new FileStream(compactedFilePath, FileMode.Open);
                    content.Add(new StreamContent(fileStream), "file", Path.GetFileName(compactedFilePath));
                    // The same token that fetched the users authorizes the upload, so it must
                    // still be valid after the permission and compression steps, which can take a
                    // while.
                    http.DefaultRequestHeaders.Add("Authorization", $"Bearer {token}");
                    // The license key picks the target on the server. For example, a key K
                    // produces MOBILE_API_BASE_URL + "/v2/migration/K".
                    var uri = new Uri($"{Parameters.MOBILE_API_BASE_URL}/v2/migration/{licenseKey}");
                    var response = await http.PostAsync(uri, content);
                    // Any non-2xx status becomes an exception whose message is the response body.
                    // That body then shows up in the log entry written by the catch below.
                    if (!response.IsSuccessStatusCode)
                    {
                        throw new Exception(await response.Content.ReadAsStringAsync());
                    }

                    Serilog.Log.Information("[Upload]: Finalizado");
                }
                catch (Exception ex)
                {
                    Serilog.Log.Error(ex, "[Upload]: Erro");
                    throw;
                }
            }
            #endregion
        }

        /// <summary>
        /// Aplica regras de segurança a um banco de dados mobile já 
        /// existente e com os dados populados, para proteger dados
        /// sensíveis. 
        /// </summary>
        /// <remarks>
        /// 1. Cria tabela de permissões de valores de cada usuário;
        /// 2. Cria tabelas de permissões de visualização de dados para
        /// cada usuário;
        /// 3. Cria permissões de visualização de dados para cada
        /// usuário;
        /// </remarks>
        internal static async Task ApplyPermissions(IDbConnection connection, string token)
        {
            Serilog.Log.Information("[Aplicar permissões]: Iniciando...");

            try
            {
                // BeginTransaction needs an open connection. A connection the caller already
                // opened is reused as it is.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                // A single transaction covers table creation and every user's rows. A failure for
                // any one user rolls back all tables and permissions built so far.
                using var transaction = connection.BeginTransaction();
                try
                {
                    // 1. Cria tabelas de auxílio
                    await SetupPermissionsTable(connection);

                    // 2. Cria permissões dos usuários
                    await SetupPermissions(connection, token);

                    // The commit is reached only after both SetupPermissionsTable and
                    // SetupPermissions finish without throwing.
                    transaction.Commit();
                }
                catch
                {
                    // Rolls back and then rethrows, so the outer catch logs the error and the
                    // caller still sees it.
                    transaction.Rollback();
                    throw;
                }

                Serilog.Log.Information("[Aplicar permissões]: Finalizado");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Aplicar permissões]: Erro");
                throw;
            }
            finally
            {
                // Closes even a connection the caller passed in already open. Later steps of
                // CreateAndUploadMobileDatabase therefore start from a closed connection.
                connection.Close();
            }
        }

        /// <summary>
        /// UsuarioValorPermissao is created before the link tables because each link table declares
        /// a REFERENCES clause on its UsuarioID column.
        /// </summary>
        internal static async Task SetupPermissionsTable(IDbConnection connection)
        {
            Serilog.Log.Information("[Cria tabelas auxiliares]: Iniciando...");

            try
            {
                await CreatePermissionsUserTable(connection);
                await CreateDataPermissionsTables(connection);

                Serilog.Log.Information("[Cria tabelas auxiliares]: Finalizado");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Cria tabelas auxiliares]: Erro");
                throw;
            }
        }

        /// <summary>
        /// The script has neither DROP nor IF NOT EXISTS, so the copy must not already contain
        /// UsuarioValorPermissao, or the CREATE throws and the transaction rolls back. In SQLite,
        /// INTEGER PRIMARY KEY makes UsuarioID the rowid. The seven flags are filled from the user
        /// fields in ApplyPermissionsToValues.
        /// </summary>
        internal static async Task CreatePermissionsUserTable(IDbConnection connection)
        {
            var sqlCreateUsuarioValorPermissao = @"CREATE TABLE [UsuarioValorPermissao] (
                            [UsuarioID] INTEGER PRIMARY KEY NOT NULL UNIQUE, 
                            [PermiteValor] BOOLEAN NOT NULL, 
                            [PermiteRentabilidade] BOOLEAN NOT NULL, 
                            [PermiteValor1] BOOLEAN NOT NULL, 
                            [PermiteValor2] BOOLEAN NOT NULL, 
                            [PermiteValor3] BOOLEAN NOT NULL, 
                            [PermiteValor4] BOOLEAN NOT NULL, 
                            [PermiteValor5] BOOLEAN NOT NULL);";

            await connection.ExecuteAsync(sqlCreateUsuarioValorPermissao);
        }

        /// <summary>
        /// Lists 32 table names. RemoveCurrentPermissionsFromUsuario, GetSqlApplyAllPermissions and
        /// GetSqlApplyPermissions each also handle the same 32 link tables, so adding or removing a
        /// data table means changing all four places to match.
        /// </summary>
        internal static async Task CreateDataPermissionsTables(IDbConnection connection)
        {
            var tables = new[]
            {
                "Canal", "Cidade", "Cliente", "ClienteCampo1", "ClienteCampo2", "ClienteCampo3", "ClienteCampo4", "ClienteCampo5",
                "Coringa", "Estado", "Filial", "Gerente", "Grupo", "Linha", "Marca", "Produto", "ProdutoCampo1", "ProdutoCampo2",
                "ProdutoCampo3", "ProdutoCampo4", "ProdutoCampo5", "Regiao", "Representante", "Segmento", "Subgrupo", "Venda",
                "VendaCampo1", "VendaCampo2", "VendaCampo3", "VendaCampo4", "VendaCampo5", "VendaProduto"
            };

            // The 32 scripts are joined with blank lines and sent as one command text, so every
            // link table is dropped and recreated in a single call.
            var tablesCreateScript = string.Join("\n\n", tables.Select(x => GetDataPermissionTableCreationScript(x)));

            await connection.ExecuteAsync(tablesCreateScript);
        }

        /// <summary>
        /// Returns the script for one link table. For "Canal" it drops CanalUsuario, then creates
        /// it with CanalID referencing Canal(ID) and UsuarioID referencing UsuarioValorPermissao,
        /// adds the composite primary key (CanalID, UsuarioID), and builds the indexes
        /// IDX_CanalUsuario_CanalID and IDX_CanalUsuario_UsuarioID.
        /// </summary>
        internal static string GetDataPermissionTableCreationScript(string tableName)
        {
            // The DROP removes the table together with its indexes, which lets the plain CREATE
            // INDEX statements succeed when the script runs again. The table name is inserted
            // as-is between brackets.
            var scriptToReturn = @$"DROP TABLE IF EXISTS [{tableName}Usuario];
                            CREATE TABLE [{tableName}Usuario](
                                [{tableName}ID] INTEGER NOT NULL REFERENCES [{tableName}]([ID]), 
                                [UsuarioID] INTEGER NOT NULL REFERENCES [UsuarioValorPermissao]([UsuarioID]),
                                PRIMARY KEY([{tableName}ID], [UsuarioID]));
                            CREATE INDEX [IDX_{tableName}Usuario_{tableName}ID]
                            ON [{tableName}Usuario]([{tableName}ID]);
                            CREATE INDEX [IDX_{tableName}Usuario_UsuarioID]
                            ON [{tableName}Usuario]([UsuarioID]);";

            return scriptToReturn;
        }

        /// <summary>
        /// Fetches every user with their permissions in one call and writes value flags first, then
        /// data rows, all on the same open connection and inside the caller's transaction.
        /// </summary>
        internal static async Task SetupPermissions(IDbConnection connection, string token)
        {
            Serilog.Log.Information("[Criar permissões]: Iniciando...");

            try
            {
                // ToList enumerates the fetched sequence only once, so both passes below see the
                // same users in the same order.
                var userPermissions = (await UsuarioCliente.GetAllWithPermissions(token)).ToList();

                // Must precede ApplyPermissionsToData. It inserts the UsuarioValorPermissao rows
                // that the link tables' UsuarioID columns reference.
                await ApplyPermissionsToValues(connection, userPermissions);
                await ApplyPermissionsToData(connection, userPermissions);

                Serilog.Log.Information("[Criar permissões]: Finalizado");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Criar permissões]: Erro");
                throw;
            }
        }

        /// <summary>
        /// Processes users one at a time and in list order. For each user it decides between no
        /// restriction, a computed set of allowed VendaProduto IDs, or nothing at all.
        /// </summary>
        internal static async Task ApplyPermissionsToData(IDbConnection connection, List<UsuarioClienteResponse> userPermissions)
        {
            Serilog.Log.Information("[Permissões de dados]: Iniciando...");

            try
            {
                var stringBuilderPermissionUsers = new StringBuilder();

                foreach (var userPermission in userPermissions)
                {
                    // Null means "no restriction" further on. That is the result when the profile
                    // is OutrosPerfis or the user has no permission sets. Otherwise the allowed
                    // IDs are computed, and that list can come back empty when no sale matches.
                    var vendaProdutoIDPermitidos_OUTROS_PERFIS = 
                        userPermission.Perfil == eUsuarioClientePerfil.OutrosPerfis
                        || userPermission.Permissoes == null
                        || userPermission.Permissoes.Count() == 0
                        ? null
                        : GetAllowedVendaProdutoIDs(connection, userPermission.Permissoes);

                    // Awaited one user at a time. The users share the same connection and the same
                    // temporary table name, so their statements must not interleave.
                    await UpdatePermissionsUsuario(connection, vendaProdutoIDPermitidos_OUTROS_PERFIS, userPermission.ID, userPermission.Administrador);
                }

                Serilog.Log.Information("[Permissões de dados]: Finalizado");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Permissões de dados]: Erro");
                throw;
            }
        }

        /// <summary>
        /// Picks the values of one column type from a permission set. For example, entries (Tipo
        /// Canal, "A"), (Tipo Estado, "SP") and (Tipo Canal, "B") with tipo Canal give ["A", "B"].
        /// Repeated values are kept.
        /// </summary>
        internal static string[] GetValuesByTipo(List<UsuarioClientePermissaoResponse> permissoes, eTipoColuna tipo)
        {
            // Tipo is stored as an int, so the enum is cast before comparing. A type with no
            // entries yields an empty array, not null.
            return permissoes.Where(x => x.Tipo == (int)tipo).Select(x => x.Valor).ToArray();
        }

        /// <summary>
        /// Filters are ANDed within one permission set, and the results of separate sets are
        /// combined as a union. For example, set 1 returning IDs {1, 2} and set 2 returning {2, 5}
        /// gives {1, 2, 5}, because Distinct drops the repeated 2.
        /// </summary>
        internal static List<int> GetAllowedVendaProdutoIDs(IDbConnection connection, List<ConjuntoPermissaoResponse> conjuntosPermissoes)
        {
            return conjuntosPermissoes.SelectMany(permissoes =>
            {
                // Maps each column type to the table, the column compared and the allowed values.
                // Every table is matched on Nome, except Venda, which uses Nota. The table string
                // also serves as the SQL parameter name in the WHERE clause.
                var mapeamentoTabelas = new Dictionary<eTipoColuna, (string tabela, string coluna, string[] valores)>
                {
                    { eTipoColuna.Canal, ("Canal", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Canal)) },
                    { eTipoColuna.Cidade, ("Cidade", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Cidade)) },
                    { eTipoColuna.Cliente, ("Cliente", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Cliente)) },
                    { eTipoColuna.ClienteCampo1, ("ClienteCampo1", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ClienteCampo1)) },
                    { eTipoColuna.ClienteCampo2, ("ClienteCampo2", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ClienteCampo2)) },
                    { eTipoColuna.ClienteCampo3, ("ClienteCampo3", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ClienteCampo3)) },
                    { eTipoColuna.ClienteCampo4, ("ClienteCampo4", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ClienteCampo4)) },
                    { eTipoColuna.ClienteCampo5, ("ClienteCampo5", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ClienteCampo5)) },
                    { eTipoColuna.Coringa, ("Coringa", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Coringa)) },
                    { eTipoColuna.Estado, ("Estado", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Estado)) },
                    { eTipoColuna.Filial, ("Filial", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Filial)) },
                    { eTipoColuna.Gerente, ("Gerente", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Gerente)) },
                    { eTipoColuna.Grupo, ("Grupo", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Grupo)) },
                    { eTipoColuna.Linha, ("Linha", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Linha)) },
                    { eTipoColuna.Marca, ("Marca", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Marca)) },
                    { eTipoColuna.Produto, ("Produto", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Produto)) },
                    { eTipoColuna.ProdutoCampo1, ("ProdutoCampo1", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ProdutoCampo1)) },
                    { eTipoColuna.ProdutoCampo2, ("ProdutoCampo2", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ProdutoCampo2)) },
                    { eTipoColuna.ProdutoCampo3, ("ProdutoCampo3", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ProdutoCampo3)) },
                    { eTipoColuna.ProdutoCampo4, ("ProdutoCampo4", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ProdutoCampo4)) },
                    { eTipoColuna.ProdutoCampo5, ("ProdutoCampo5", "Nome", GetValuesByTipo(permissoes, eTipoColuna.ProdutoCampo5)) },
                    { eTipoColuna.Regiao, ("Regiao", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Regiao)) },
                    { eTipoColuna.Representante, ("Representante", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Representante)) },
                    { eTipoColuna.Segmento, ("Segmento", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Segmento)) },
                    { eTipoColuna.Subgrupo, ("Subgrupo", "Nome", GetValuesByTipo(permissoes, eTipoColuna.Subgrupo)) },
                    { eTipoColuna.Venda, ("Venda", "Nota", GetValuesByTipo(permissoes, eTipoColuna.Venda)) },
                    { eTipoColuna.VendaCampo1, ("VendaCampo1", "Nome", GetValuesByTipo(permissoes, eTipoColuna.VendaCampo1)) },
                    { eTipoColuna.VendaCampo2, ("VendaCampo2", "Nome", GetValuesByTipo(permissoes, eTipoColuna.VendaCampo2)) },
                    { eTipoColuna.VendaCampo3, ("VendaCampo3", "Nome", GetValuesByTipo(permissoes, eTipoColuna.VendaCampo3)) },
                    { eTipoColuna.VendaCampo4, ("VendaCampo4", "Nome", GetValuesByTipo(permissoes, eTipoColuna.VendaCampo4)) },
                    { eTipoColuna.VendaCampo5, ("VendaCampo5", "Nome", GetValuesByTipo(permissoes, eTipoColuna.VendaCampo5)) }
                };

                // Adds a clause only for types that have values, such as "Canal.Nome IN @Canal".
                // The sequence is lazy and is evaluated again by both Any and string.Join.
                var whereList = mapeamentoTabelas
                    .Where(x => x.Value.valores.Length > 0)
                    .Select(x => $"{x.Value.tabela}.{x.Value.coluna} IN @{x.Value.tabela}");

                // Every join is an inner join, so a VendaProduto whose chain has no matching row
                // in any one of these tables is never returned, even if no filter mentions that
                // table.
                var query = @"Select VendaProduto.ID
                                        From VendaProduto
                                        Inner Join Venda ON VendaProduto.VendaID = Venda.ID
                                        Inner Join Canal ON Venda.CanalID = Canal.ID
                                        Inner Join Cliente ON Venda.ClienteID = Cliente.ID
                                        Inner Join Cidade ON Cliente.CidadeID = Cidade.ID
                                        Inner Join ClienteCampo1 ON Cliente.Campo1ID = ClienteCampo1.ID
                                        Inner Join ClienteCampo2 ON Cliente.Campo2ID = ClienteCampo2.ID
                                        Inner Join ClienteCampo3 ON Cliente.Campo3ID = ClienteCampo3.ID
                                        Inner Join ClienteCampo4 ON Cliente.Campo4ID = ClienteCampo4.ID
                                        Inner Join ClienteCampo5 ON Cliente.Campo5ID = ClienteCampo5.ID
                                        Inner Join Coringa ON Venda.CoringaID = Coringa.ID
                                        Inner Join Estado ON Cidade.EstadoID = Estado.ID
                                        Inner Join Filial ON Venda.FilialID = Filial.ID
                                        Inner Join Gerente ON Venda.GerenteID = Gerente.ID
                                        Inner Join Grupo ON Produto.GrupoID = Grupo.ID
                                        Inner Join Linha ON Produto.LinhaID = Linha.ID
                                        Inner Join Marca ON Produto.MarcaID = Marca.ID
                                        Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                        Inner Join ProdutoCampo1 ON Produto.Campo1ID = ProdutoCampo1.ID
                                        Inner Join ProdutoCampo2 ON Produto.Campo2ID = ProdutoCampo2.ID
                                        Inner Join ProdutoCampo3 ON Produto.Campo3ID = ProdutoCampo3.ID
                                        Inner Join ProdutoCampo4 ON Produto.Campo4ID = ProdutoCampo4.ID
                                        Inner Join ProdutoCampo5 ON Produto.Campo5ID = ProdutoCampo5.ID
                                        Inner Join Regiao ON Venda.RegiaoID = Regiao.ID
                                        Inner Join Representante ON Venda.RepresentanteID = Representante.ID
                                        Inner Join Segmento ON Venda.SegmentoID = Segmento.ID
                                        Inner Join Subgrupo ON Produto.SubgrupoID = subgrupo.ID
                                        Inner Join VendaCampo1 ON Venda.Campo1ID = VendaCampo1.ID
                                        Inner Join VendaCampo2 ON Venda.Campo2ID = VendaCampo2.ID
                                        Inner Join VendaCampo3 ON Venda.Campo3ID = VendaCampo3.ID
                                        Inner Join VendaCampo4 ON Venda.Campo4ID = VendaCampo4.ID
                                        Inner Join VendaCampo5 ON Venda.Campo5ID = VendaCampo5.ID";

                // A permission set with no values of any type adds no WHERE clause. It then
                // returns every VendaProduto that survives the joins, which widens the union for
                // that user.
                if (whereList.Any())
                {
                    // Two populated types produce, for example, " Where Canal.Nome IN @Canal AND
                    // Estado.Nome IN @Estado".
                    query += $@" Where {string.Join(" AND ", whereList)}";
                }

                // Each property name must equal the matching tabela string, or the @name in the
                // clause is left without a value. Dapper expands an array bound to IN, so ["SP",
                // "RJ"] becomes a two-item list. With buffered set to true, each set's IDs are
                // fully read before the next set runs.
                return connection.Query<int>(query, new
                {
                    Canal = mapeamentoTabelas[eTipoColuna.Canal].valores,
                    Cidade = mapeamentoTabelas[eTipoColuna.Cidade].valores,
                    Cliente = mapeamentoTabelas[eTipoColuna.Cliente].valores,
                    ClienteCampo1 = mapeamentoTabelas[eTipoColuna.ClienteCampo1].valores,
                    ClienteCampo2 = mapeamentoTabelas[eTipoColuna.ClienteCampo2].valores,
                    ClienteCampo3 = mapeamentoTabelas[eTipoColuna.ClienteCampo3].valores,
                    ClienteCampo4 = mapeamentoTabelas[eTipoColuna.ClienteCampo4].valores,
                    ClienteCampo5 = mapeamentoTabelas[eTipoColuna.ClienteCampo5].valores,
                    Coringa = mapeamentoTabelas[eTipoColuna.Coringa].valores,
                    Estado = mapeamentoTabelas[eTipoColuna.Estado].valores,
                    Filial = mapeamentoTabelas[eTipoColuna.Filial].valores,
                    Gerente = mapeamentoTabelas[eTipoColuna.Gerente].valores,
                    Grupo = mapeamentoTabelas[eTipoColuna.Grupo].valores,
                    Linha = mapeamentoTabelas[eTipoColuna.Linha].valores,
                    Marca = mapeamentoTabelas[eTipoColuna.Marca].valores,
                    Produto = mapeamentoTabelas[eTipoColuna.Produto].valores,
                    ProdutoCampo1 = mapeamentoTabelas[eTipoColuna.ProdutoCampo1].valores,
                    ProdutoCampo2 = mapeamentoTabelas[eTipoColuna.ProdutoCampo2].valores,
                    ProdutoCampo3 = mapeamentoTabelas[eTipoColuna.ProdutoCampo3].valores,
                    ProdutoCampo4 = mapeamentoTabelas[eTipoColuna.ProdutoCampo4].valores,
                    ProdutoCampo5 = mapeamentoTabelas[eTipoColuna.ProdutoCampo5].valores,
                    Regiao = mapeamentoTabelas[eTipoColuna.Regiao].valores,
                    Representante = mapeamentoTabelas[eTipoColuna.Representante].valores,
                    Segmento = mapeamentoTabelas[eTipoColuna.Segmento].valores,
                    Subgrupo = mapeamentoTabelas[eTipoColuna.Subgrupo].valores,
                    Venda = mapeamentoTabelas[eTipoColuna.Venda].valores,
                    VendaCampo1 = mapeamentoTabelas[eTipoColuna.VendaCampo1].valores,
                    VendaCampo2 = mapeamentoTabelas[eTipoColuna.VendaCampo2].valores,
                    VendaCampo3 = mapeamentoTabelas[eTipoColuna.VendaCampo3].valores,
                    VendaCampo4 = mapeamentoTabelas[eTipoColuna.VendaCampo4].valores,
                    VendaCampo5 = mapeamentoTabelas[eTipoColuna.VendaCampo5].valores,
                }, transaction: null, buffered: true);
            })
            .Distinct()
            .ToList();
        }

        /// <summary>
        /// Rewrites one user's link-table rows. Administrators end up with none, a null list grants
        /// every row of every table, an empty list grants nothing, and a non-empty list grants the
        /// rows reached from those VendaProduto IDs.
        /// </summary>
        internal static async Task UpdatePermissionsUsuario(
            IDbConnection connection,
            List<int> vendaProdutoIDPermitidos,
            int usuarioID,
            bool ehAdministrador)
        {
            Serilog.Log.Information($"[Atualiza permissões de usuário {usuarioID}]: Iniciando...");

            try
            {
                // The removal runs before any branch, so a user processed twice never hits the
                // composite primary key, and administrators or users with an empty list are left
                // with no rows at all.
                await RemoveCurrentPermissionsFromUsuario();
                // Null and empty are different cases. Null means no restriction (all rows), while
                // an empty list means a restriction that matched nothing.
                bool temRestricaoDeVendas = vendaProdutoIDPermitidos != null;
                if (!ehAdministrador)
                {
                    // Returns early after the removal. The catch is skipped, and so is the
                    // "Concluído" log line, since that line comes after this point.
                    if (temRestricaoDeVendas && vendaProdutoIDPermitidos.Count == 0)
                    {
                        // Se o usuário não tem vendas autorizadas, não adiciona permissões
                        return;
                    }

                    // The restricted script carries one INSERT per allowed ID, while the
                    // unrestricted one has a fixed 32 statements.
                    var sqlList = temRestricaoDeVendas ? GetSqlApplyPermissions() : GetSqlApplyAllPermissions();

                    foreach (var sql in sqlList)
                    {
                        // Statements run one at a time on the open connection, and the same
                        // parameter object is passed to each. Only UsuarioID appears in the
                        // statements' text, and the ID list goes into the script as literal
                        // values.
                        await connection.ExecuteAsync(sql, new { UsuarioID = usuarioID, VendaProdutoIDPermitidos = vendaProdutoIDPermitidos });
                    }
                }

                Serilog.Log.Information($"[Atualiza permissões de usuário {usuarioID}]: Concluído");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Atualiza permissões de usuário]: Erro");
                throw;
            }

            // A local function that reads usuarioID from the enclosing method.
            async Task RemoveCurrentPermissionsFromUsuario()
            {
                // Deletes the user from all 32 link tables in one batch. UsuarioValorPermissao is
                // not touched here, because ApplyPermissionsToValues manages it.
                var sql = @"Delete From CanalUsuario Where UsuarioID = @UsuarioID;
                                Delete From CidadeUsuario Where UsuarioID = @UsuarioID;
                                Delete From ClienteUsuario Where UsuarioID = @UsuarioID;
                                Delete From ClienteCampo1Usuario Where UsuarioID = @UsuarioID;
                                Delete From ClienteCampo2Usuario Where UsuarioID = @UsuarioID;
                                Delete From ClienteCampo3Usuario Where UsuarioID = @UsuarioID;
                                Delete From ClienteCampo4Usuario Where UsuarioID = @UsuarioID;
                                Delete From ClienteCampo5Usuario Where UsuarioID = @UsuarioID;
                                Delete From CoringaUsuario Where UsuarioID = @UsuarioID;
                                Delete From EstadoUsuario Where UsuarioID = @UsuarioID;
                                Delete From FilialUsuario Where UsuarioID = @UsuarioID;
                                Delete From GerenteUsuario Where UsuarioID = @UsuarioID;
                                Delete From GrupoUsuario Where UsuarioID = @UsuarioID;
                                Delete From LinhaUsuario Where UsuarioID = @UsuarioID;
                                Delete From MarcaUsuario Where UsuarioID = @UsuarioID;
                                Delete From ProdutoUsuario Where UsuarioID = @UsuarioID;
                                Delete From ProdutoCampo1Usuario Where UsuarioID = @UsuarioID;
                                Delete From ProdutoCampo2Usuario Where UsuarioID = @UsuarioID;
                                Delete From ProdutoCampo3Usuario Where UsuarioID = @UsuarioID;
                                Delete From ProdutoCampo4Usuario Where UsuarioID = @UsuarioID;
                                Delete From ProdutoCampo5Usuario Where UsuarioID = @UsuarioID;
                                Delete From RegiaoUsuario Where UsuarioID = @UsuarioID;
                                Delete From RepresentanteUsuario Where UsuarioID = @UsuarioID;
                                Delete From SegmentoUsuario Where UsuarioID = @UsuarioID;
                                Delete From SubgrupoUsuario Where UsuarioID = @UsuarioID;
                                Delete From VendaUsuario Where UsuarioID = @UsuarioID;
                                Delete From VendaCampo1Usuario Where UsuarioID = @UsuarioID;
                                Delete From VendaCampo2Usuario Where UsuarioID = @UsuarioID;
                                Delete From VendaCampo3Usuario Where UsuarioID = @UsuarioID;
                                Delete From VendaCampo4Usuario Where UsuarioID = @UsuarioID;
                                Delete From VendaCampo5Usuario Where UsuarioID = @UsuarioID;
                                Delete From VendaProdutoUsuario Where UsuarioID = @UsuarioID;";

                await connection.ExecuteAsync(sql, new { UsuarioID = usuarioID });
            }

            // Builds the restricted script in order: drop and create the temporary table, one
            // INSERT per allowed ID, 32 link-table INSERTs, and a final drop. For 3 allowed IDs
            // that makes 2 + 3 + 32 + 1 = 38 statements.
            List<string> GetSqlApplyPermissions()
            {
                // SQLite keeps a temporary table only for the life of the connection. It works
                // here because ApplyPermissions holds the connection open across every statement
                // for every user. The leading DROP also clears any table left over from an earlier
                // user.
                var scriptToReturn = new List<string>
                {
                    @"Drop Table IF Exists [TempPermissaoVendaProdutoUsuario]",
                    @"Create Temporary Table TempPermissaoVendaProdutoUsuario (VendaProdutoID INTEGER Not Null Default 0);"
                };

                // One INSERT per ID, with the integer value written straight into the text. The
                // list's size sets how many statements run.
                scriptToReturn.AddRange(vendaProdutoIDPermitidos.Select(vendaProdutoID => $"Insert Into TempPermissaoVendaProdutoUsuario Values ({vendaProdutoID});"));

                // Each INSERT follows the same pattern: a join without ON whose WHERE acts as the
                // join condition on the allowed IDs. SELECT DISTINCT writes each (ID, UsuarioID)
                // pair only once, matching the link table's composite primary key.
                scriptToReturn.Add(@"Insert Into CanalUsuario(CanalID, UsuarioID)
                                    Select Distinct Venda.CanalID, @UsuarioID
                                    From Venda
                                    Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                    Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into CidadeUsuario(CidadeID, UsuarioID)
                                Select Distinct Cliente.CidadeID, @UsuarioID
                                From Cliente
                                Inner Join Venda ON Cliente.ID = Venda.ClienteID
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ClienteUsuario(ClienteID, UsuarioID)
                                Select Distinct Venda.ClienteID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID"); 

                scriptToReturn.Add(@"Insert Into ClienteCampo1Usuario(ClienteCampo1ID, UsuarioID)
                                Select Distinct Cliente.Campo1ID, @UsuarioID
                                From Cliente
                                Inner Join Venda ON Cliente.ID = Venda.ClienteID
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ClienteCampo2Usuario(ClienteCampo2ID, UsuarioID)
                                Select Distinct Cliente.Campo2ID, @UsuarioID
                                From Cliente
                                Inner Join Venda ON Cliente.ID = Venda.ClienteID
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ClienteCampo3Usuario(ClienteCampo3ID, UsuarioID)
                                Select Distinct Cliente.Campo3ID, @UsuarioID
                                From Cliente
                                Inner Join Venda ON Cliente.ID = Venda.ClienteID
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ClienteCampo4Usuario(ClienteCampo4ID, UsuarioID)
                                Select Distinct Cliente.Campo4ID, @UsuarioID
                                From Cliente
                                Inner Join Venda ON Cliente.ID = Venda.ClienteID
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ClienteCampo5Usuario(ClienteCampo5ID, UsuarioID)
                                Select Distinct Cliente.Campo5ID, @UsuarioID
                                From Cliente
                                Inner Join Venda ON Cliente.ID = Venda.ClienteID
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into CoringaUsuario(CoringaID, UsuarioID)
                                Select Distinct Venda.CoringaID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                // Estado has no direct key on Venda, so it is reached through Cliente and then
                // Cidade. A sale whose client or city is missing adds no Estado row.
                scriptToReturn.Add(@"Insert Into EstadoUsuario(EstadoID, UsuarioID)
                                Select Distinct Cidade.EstadoID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Cliente ON Venda.ClienteID = Cliente.ID
                                Inner Join Cidade ON Cliente.CidadeID = Cidade.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into FilialUsuario(FilialID, UsuarioID)
                                Select Distinct Venda.FilialID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into GerenteUsuario(GerenteID, UsuarioID)
                                Select Distinct Venda.GerenteID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into GrupoUsuario(GrupoID, UsuarioID)
                                Select Distinct Produto.GrupoID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into LinhaUsuario(LinhaID, UsuarioID)
                                Select Distinct Produto.LinhaID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into MarcaUsuario(MarcaID, UsuarioID)
                                Select Distinct Produto.MarcaID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ProdutoUsuario(ProdutoID, UsuarioID)
                                Select Distinct VendaProduto.ProdutoID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ProdutoCampo1Usuario(ProdutoCampo1ID, UsuarioID)
                                Select Distinct Produto.Campo1ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ProdutoCampo2Usuario(ProdutoCampo2ID, UsuarioID)
                                Select Distinct Produto.Campo2ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ProdutoCampo3Usuario(ProdutoCampo3ID, UsuarioID)
                                Select Distinct Produto.Campo3ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ProdutoCampo4Usuario(ProdutoCampo4ID, UsuarioID)
                                Select Distinct Produto.Campo4ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into ProdutoCampo5Usuario(ProdutoCampo5ID, UsuarioID)
                                Select Distinct Produto.Campo5ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into RegiaoUsuario(RegiaoID, UsuarioID)
                                Select Distinct Venda.RegiaoID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into RepresentanteUsuario(RepresentanteID, UsuarioID)
                                Select Distinct Venda.RepresentanteID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into SegmentoUsuario(SegmentoID, UsuarioID)
                                Select Distinct Venda.SegmentoID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into SubgrupoUsuario(SubgrupoID, UsuarioID)
                                Select Distinct Produto.SubgrupoID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                // The Produto join keeps only sale lines whose product exists before each sale ID
                // is taken from the line.
                scriptToReturn.Add(@"Insert Into VendaUsuario(VendaID, UsuarioID)
                                Select Distinct VendaProduto.VendaID, @UsuarioID
                                From VendaProduto
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into VendaCampo1Usuario(VendaCampo1ID, UsuarioID)
                                Select Distinct Venda.Campo1ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into VendaCampo2Usuario(VendaCampo2ID, UsuarioID)
                                Select Distinct Venda.Campo2ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into VendaCampo3Usuario(VendaCampo3ID, UsuarioID)
                                Select Distinct Venda.Campo3ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into VendaCampo4Usuario(VendaCampo4ID, UsuarioID)
                                Select Distinct Venda.Campo4ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                scriptToReturn.Add(@"Insert Into VendaCampo5Usuario(VendaCampo5ID, UsuarioID)
                                Select Distinct Venda.Campo5ID, @UsuarioID
                                From Venda
                                Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID
                                Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                // Has no DISTINCT. The IDs come from the Distinct list built in
                // GetAllowedVendaProdutoIDs, so each (VendaProdutoID, UsuarioID) pair appears only
                // once under the primary key.
                scriptToReturn.Add(@"Insert Into VendaProdutoUsuario(VendaProdutoID, UsuarioID)
                                Select ID, @UsuarioID
                                From VendaProduto
                                Inner Join TempPermissaoVendaProdutoUsuario Where VendaProduto.ID = TempPermissaoVendaProdutoUsuario.VendaProdutoID");

                // Drops the temporary table once this user's inserts are done, so the next user
                // starts from an empty table after their own create.
                scriptToReturn.Add($"Drop Table IF Exists [TempPermissaoVendaProdutoUsuario]");

                return scriptToReturn;
            }
        }

        /// <summary>
        /// The unrestricted case gives the user every row of every data table, one INSERT per link
        /// table, and each ID appears once since it comes from that table's ID column.
        /// </summary>
        internal static List<string> GetSqlApplyAllPermissions()
        {
            return new List<string>
            {
                "Insert Into CanalUsuario(CanalID, UsuarioID) Select ID, @UsuarioID From Canal;",
                "Insert Into CidadeUsuario(CidadeID, UsuarioID) Select ID, @UsuarioID From Cidade;",
                "Insert Into ClienteUsuario(ClienteID, UsuarioID) Select ID, @UsuarioID From Cliente;",
                "Insert Into ClienteCampo1Usuario(ClienteCampo1ID, UsuarioID) Select ID, @UsuarioID From ClienteCampo1;",
                "Insert Into ClienteCampo2Usuario(ClienteCampo2ID, UsuarioID) Select ID, @UsuarioID From ClienteCampo2;",
                "Insert Into ClienteCampo3Usuario(ClienteCampo3ID, UsuarioID) Select ID, @UsuarioID From ClienteCampo3;",
                "Insert Into ClienteCampo4Usuario(ClienteCampo4ID, UsuarioID) Select ID, @UsuarioID From ClienteCampo4;",
                "Insert Into ClienteCampo5Usuario(ClienteCampo5ID, UsuarioID) Select ID, @UsuarioID From ClienteCampo5;",
                "Insert Into CoringaUsuario(CoringaID, UsuarioID) Select ID, @UsuarioID From Coringa;",
                "Insert Into EstadoUsuario(EstadoID, UsuarioID) Select ID, @UsuarioID From Estado;",
                "Insert Into FilialUsuario(FilialID, UsuarioID) Select ID, @UsuarioID From Filial;",
                "Insert Into GerenteUsuario(GerenteID, UsuarioID) Select ID, @UsuarioID From Gerente;",
                "Insert Into GrupoUsuario(GrupoID, UsuarioID) Select ID, @UsuarioID From Grupo;",
                "Insert Into LinhaUsuario(LinhaID, UsuarioID) Select ID, @UsuarioID From Linha;",
                "Insert Into MarcaUsuario(MarcaID, UsuarioID) Select ID, @UsuarioID From Marca;",
                "Insert Into ProdutoUsuario(ProdutoID, UsuarioID) Select ID, @UsuarioID From Produto;",
                "Insert Into ProdutoCampo1Usuario(ProdutoCampo1ID, UsuarioID) Select ID, @UsuarioID From ProdutoCampo1;",
                "Insert Into ProdutoCampo2Usuario(ProdutoCampo2ID, UsuarioID) Select ID, @UsuarioID From ProdutoCampo2;",
                "Insert Into ProdutoCampo3Usuario(ProdutoCampo3ID, UsuarioID) Select ID, @UsuarioID From ProdutoCampo3;",
                "Insert Into ProdutoCampo4Usuario(ProdutoCampo4ID, UsuarioID) Select ID, @UsuarioID From ProdutoCampo4;",
                "Insert Into ProdutoCampo5Usuario(ProdutoCampo5ID, UsuarioID) Select ID, @UsuarioID From ProdutoCampo5;",
                "Insert Into RegiaoUsuario(RegiaoID, UsuarioID) Select ID, @UsuarioID From Regiao;",
                "Insert Into RepresentanteUsuario(RepresentanteID, UsuarioID) Select ID, @UsuarioID From Representante;",
                "Insert Into SegmentoUsuario(SegmentoID, UsuarioID) Select ID, @UsuarioID From Segmento;",
                "Insert Into SubgrupoUsuario(SubgrupoID, UsuarioID) Select ID, @UsuarioID From Subgrupo;",
                "Insert Into VendaUsuario(VendaID, UsuarioID) Select ID, @UsuarioID From Venda;",
                "Insert Into VendaCampo1Usuario(VendaCampo1ID, UsuarioID) Select ID, @UsuarioID From VendaCampo1;",
                "Insert Into VendaCampo2Usuario(VendaCampo2ID, UsuarioID) Select ID, @UsuarioID From VendaCampo2;",
                "Insert Into VendaCampo3Usuario(VendaCampo3ID, UsuarioID) Select ID, @UsuarioID From VendaCampo3;",
                "Insert Into VendaCampo4Usuario(VendaCampo4ID, UsuarioID) Select ID, @UsuarioID From VendaCampo4;",
                "Insert Into VendaCampo5Usuario(VendaCampo5ID, UsuarioID) Select ID, @UsuarioID From VendaCampo5;",
                "Insert Into VendaProdutoUsuario(VendaProdutoID, UsuarioID) Select ID, @UsuarioID From VendaProduto;"
            };
        }

        /// <summary>
        /// Aplica os valores permitidos da aplicação desktop no banco
        /// de dados mobile para qualquer usuário que tenha pelo menos
        /// um conjunto de permissões. Usuários sem esse conjunto ficam
        /// com todos os valores permitidos no banco.
        /// </summary>
        internal static async Task ApplyPermissionsToValues(IDbConnection connection, List<UsuarioClienteResponse> users)
        {
            // Administrators get their row deleted and none inserted. Every other user gets
            // exactly one row holding their seven flags.
            Serilog.Log.Information("[Permissões de valores]: Iniciando...");

            try
            {
                var query = new StringBuilder();

                // Builds a single batch for all users, with a Delete before each Insert, so
                // running the method again does not collide with the UsuarioID primary key.
                foreach (var user in users)
                {
                    query.AppendLine($@"Delete From UsuarioValorPermissao Where UsuarioID = {user.ID};");

                    if (!user.Administrador)
                    {
                        // The ID and the C# bool values are written directly into the text. For
                        // example, user 7 with AcessaValor true produces "Values (7, True, ...)".
                        query.AppendLine($@"Insert Into UsuarioValorPermissao (UsuarioID, PermiteValor, PermiteRentabilidade, PermiteValor1, PermiteValor2, PermiteValor3, PermiteValor4, PermiteValor5)
                                    Values ({user.ID}, {user.AcessaValor}, {user.AcessaRentabilidade}, {user.AcessaValorAdicional1}, {user.AcessaValorAdicional2}, {user.AcessaValorAdicional3}, {user.AcessaValorAdicional4}, {user.AcessaValorAdicional5});");
                    }
                }

                // The whole batch goes out as one command text.
                await connection.ExecuteAsync(query.ToString());

                Serilog.Log.Information("[Permissões de valores]: Finalizado");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Permissões de valores]: Erro");
                throw;
            }
        }

        internal static async Task BuildDatabaseIndices(IDbConnection connection)
        {
            Serilog.Log.Information("[Cria índices]: Iniciando...");

            try
            {
                await CreateIndexSales(connection);
                await SetCacheSize(connection);

                Serilog.Log.Information("[Cria índices]: Finalizado");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Cria índices]: Erro");
                throw;
            }
        }

        /// <summary>
        /// IF NOT EXISTS lets this run on a copy that already has the index without failing.
        /// </summary>
        internal static async Task CreateIndexSales(IDbConnection connection)
        {
            await connection.ExecuteAsync("create index if not exists Idx_Venda_Emissao on Venda(Emissao);");
        }

        /// <summary>
        /// A positive cache_size is read by SQLite as a page count, and the setting applies only to
        /// the connection it is executed on.
        /// </summary>
        internal static async Task SetCacheSize(IDbConnection connection)
        {
            await connection.ExecuteAsync("PRAGMA cache_size = 100000000;");
        }

        /// <summary>
        /// Compresses the file into the shared temporary folder and returns the new path. The
        /// caller uploads that file and then deletes it.
        /// </summary>
        internal static async Task<string> CompactDatabase(string databaseFilePath)
        {
            Serilog.Log.Information($"[Compacta banco]: Iniciando compactação de '{databaseFilePath}'...");
            
            try
            {
                // The source file is left in place. The caller's finally block deletes it
                // separately.
                var compactedFilePath = await CompactHelpers.CompactLZMAFile(databaseFilePath, TemporaryPath);
                
                Serilog.Log.Information($"[Compacta banco]: Finalizado. Arquivo compactado em '{compactedFilePath}'");
                
                return compactedFilePath;
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Compacta banco]: Erro");
                throw;
            }
        }
    }
}
