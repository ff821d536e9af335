/*
 * Upgrades a licensed SQLite database file in place when its stored schema version calls for it.
 * AtualizaBancoSeNecessarioAsync reads the version from X_VERSAO: it returns at 5, rejects
 * anything lower and otherwise hands off to AtualizaVersaoBancoAsync. That method keeps a list of
 * upgrade steps and runs those newer than the current version, in ascending order, against a copy
 * of the file in the temporary folder. Only after every step finishes is the copy written back
 * over the original.
 */
using System;
using System.Data.SQLite;
using System.Threading.Tasks;
using Dapper;
using System.Linq;
using System.Collections.Generic;
using Serilog;
using Cyreren.Core.Helpers;
using System.IO;

namespace Cyreren.Core.Services
{

    public static class DatabaseUpgradeService
    {
        public static async Task AtualizaBancoSeNecessarioAsync(string caminhoBanco, string chaveLicenca)
        {

            // A null or empty path counts as nothing to upgrade, so the method returns without
            // logging.
            if (string.IsNullOrEmpty(caminhoBanco))
                return;

            try
            {
                Log.Information("[Atualização de versão do banco]: Iniciando...");

                var versaoAtual = GetVersaoBanco(caminhoBanco, chaveLicenca);

                if (versaoAtual == 5)
                {
                    Log.Information("[Atualização de versão do banco]: Banco já está na versão mais recente.");
                    return;
                }

                // A version of 0 also lands here, which is what ExecuteScalar<int> gives when
                // X_VERSAO has no row.
                if (versaoAtual < 5)
                {
                    Log.Error("[Atualização de versão do banco]: Versão do banco não suportada.");
                    throw new Exception("Versão do banco não suportada.");
                }

                await AtualizaVersaoBancoAsync(versaoAtual, caminhoBanco, chaveLicenca);
            }
            catch (Exception ex)
            {
                // Errors are logged and rethrown, so callers still receive the original exception.
                Log.Error(ex, "[Atualização de versão do banco]: Erro ao atualizar banco de dados.");
                throw;
            }
        }

        public static int GetVersaoBanco(string caminhoBanco, string chaveLicenca)
        {
            int GetVersao(string connectionString)
            {
                var query = "Select Versao From X_VERSAO Limit 1;";
                using (var connection = new SQLiteConnection(connectionString))
                {
                    return connection.ExecuteScalar<int>(query);
                }
            }

            // DatabaseHelpers builds the connection string from the path and the licence key.
            var stringConexao = DatabaseHelpers.GetConnectionString(caminhoBanco, chaveLicenca);

            return GetVersao(stringConexao);
        }

        /// <summary>
        /// Pairs a target version with the step that brings the database to it.
        /// </summary>
        private class VersaoAtualizacao
        {
            public int Versao { get; set; }
            public Func<VersaoAtualizacaoParams, Task> Atualizacao { get; set; }
        }

        private static async Task AtualizaVersaoBancoAsync(int versaoAtual, string caminhoBanco, string chaveLicenca)
        {
            // Only steps whose Versao is above versaoAtual pass the filter, sorted ascending. With
            // versaoAtual 6, the single step for version 6 is filtered out and the method returns
            // before any file is copied.
            var atualizacoes = new List<VersaoAtualizacao>()
            {
                new VersaoAtualizacao
                {
                    Versao = 6,
                    Atualizacao = Atualizacao6
                }
            }.Where(x => x.Versao > versaoAtual)
            .OrderBy(x => x.Versao);

            if (atualizacoes.Count() == 0)
            {
                return;
            }

            // All steps run on a copy in the temporary folder; if one throws, the copy-back at the
            // end is skipped and the original file is left untouched.
            var caminhoBancoTemporario = AtualizarCopiaBancoOriginal(caminhoBanco);

            string GetStringConexaoBancoTemporario(string caminho)
            {
                // The copy is opened with SQLite version 3, WAL journaling and the password that
                // DatabaseHelpers derives from the licence key.
                var stringBuilder = new SQLiteConnectionStringBuilder()
                {
                    DataSource = caminhoBancoTemporario,
                    Version = 3,
                    JournalMode = SQLiteJournalModeEnum.Wal,
                    Password = DatabaseHelpers.GetSenhaBanco(chaveLicenca)
                };

                return stringBuilder.ToString();
            }

            var stringConexaoBancoTemporario = GetStringConexaoBancoTemporario(caminhoBancoTemporario);

            // Each step is awaited before the next starts, so a later step sees the schema the
            // earlier one left.
            foreach(var atualizacao in atualizacoes)
            {
                Log.Information($"[Atualização de versão do banco]: Atualizando banco para a versão {atualizacao.Versao}...");
                await atualizacao.Atualizacao.Invoke(new VersaoAtualizacaoParams
                {
                    caminhoBanco = caminhoBanco,
                    chaveLicenca = chaveLicenca,
                    stringConexaoBancoTemporario = stringConexaoBancoTemporario
                });
                Log.Information($"[Atualização de versão do banco]: Banco atualizado para a versão {atualizacao.Versao}.");
            }

            AtualizaCaminhoBancoOriginal(caminhoBancoTemporario, caminhoBanco);
        }

        /// <summary>
        /// Values handed to each upgrade step; being a struct, each call gets its own copy.
        /// </summary>
        private struct VersaoAtualizacaoParams
        {
            public string caminhoBanco;
            public string chaveLicenca;
            public string stringConexaoBancoTemporario;
        }


        /// <summary>
        /// Brings the schema to version 6: it creates ClienteRede, rebuilds Cliente with a RedeID
        /// column that references it, then records 6 in X_Versao. The three batches share no
        /// transaction, and each opens its own connection on the copy. The version is written only
        /// if both schema batches succeed, because an exception stops the chain.
        /// </summary>
        private static async Task Atualizacao6(VersaoAtualizacaoParams options)
        {
            // Opens a new connection on the temporary copy for each statement batch and closes it
            // when the batch is done.
            async Task ExecuteSqlAsync(string sql)
            {
                using (var connection = new SQLiteConnection(options.stringConexaoBancoTemporario))
                {
                    await connection.ExecuteAsync(sql);
                }
            }


            async Task CreateTablaClienteRede()
            {
                // The statement has no IF NOT EXISTS, so it fails if ClienteRede already exists.
                var query = @"
                            CREATE TABLE [ClienteRede](
                                [ID] INTEGER CONSTRAINT [PK_T_ClienteRede] PRIMARY KEY NOT NULL UNIQUE, 
                                [Nome] VARCHAR(50) NOT NULL UNIQUE);
                            
                            CREATE UNIQUE INDEX [Id_ClienteRede] ON [ClienteRede]([ID]);";

                await ExecuteSqlAsync(query);
            }

            async Task ApplyExpectationsToCliente()
            {
                // Rebuilds Cliente in these steps: rename the old table, create the new definition
                // with RedeID, copy every row with its rowid so IDs stay the same, drop the old
                // table and recreate the PK_T_Cliente index. Foreign key checks are off during the
                // rebuild, and the savepoint commits the steps together at RELEASE. RedeID is
                // missing from the INSERT column list, so copied rows get NULL there.
                var query = @"
                    PRAGMA [main].legacy_alter_table = 'on';

                    PRAGMA [main].foreign_keys = 'off';

                    SAVEPOINT [sqlite_expert_apply_design_transaction];

                    DROP INDEX [main].[PK_T_Cliente];

                    ALTER TABLE [main].[Cliente] RENAME TO [_sqliteexpert_temp_table_1];

                    CREATE TABLE [main].[Cliente](
                      [ID] INTEGER CONSTRAINT [PK_T_Cliente] PRIMARY KEY NOT NULL UNIQUE, 
                      [Nome] VARCHAR(100) NOT NULL, 
                      [CnpjInicio] CHAR(9) NOT NULL, 
                      [CnpjTotal] CHAR(13) NOT NULL UNIQUE, 
                      [CidadeID] INTEGER NOT NULL CONSTRAINT [FK_T_Cliente_T_Cidade] REFERENCES [Cidade]([ID]), 
                      [Endereco] VARCHAR(150), 
                      [Cep] CHAR(9), 
                      [Telefone] VARCHAR(100), 
                      [Email] VARCHAR(100), 
                      [Observacoes] VARCHAR(500), 
                      [Campo1ID] INTEGER REFERENCES [ClienteCampo1]([ID]), 
                      [Campo2ID] INTEGER REFERENCES [ClienteCampo2]([ID]), 
                      [Campo3ID] INTEGER REFERENCES [ClienteCampo3]([ID]), 
                      [Campo4ID] INTEGER REFERENCES [ClienteCampo4]([ID]), 
                      [Campo5ID] INTEGER REFERENCES [ClienteCampo5]([ID]), 
                      [Latitude] VARCHAR(30) DEFAULT 0, 
                      [Longitude] VARCHAR(30) DEFAULT 0, 
                      [StatusLocalizacaoID] TINYINT NOT NULL DEFAULT 1 REFERENCES [StatusLocalizacao]([ID]), 
                      [PrecisaoLocalizacaoID] TINYINT REFERENCES [PrecisaoLocalizacao]([ID]), 
                      [DataUltimaLocalizacao] DATETIME, 
                      [DataUltimaTentativa] DATETIME, 
                      [StatusUltimaTentativaID] TINYINT NOT NULL DEFAULT 1 REFERENCES [StatusLocalizacao]([ID]), 
                      [GooglePlaceID] VARCHAR(20), 
                      [RuaLocalizada] VARCHAR(500), 
                      [NumeroLocalizado] VARCHAR(30), 
                      [BairroLocalizado] VARCHAR(500), 
                      [CepLocalizado] VARCHAR(20), 
                      [CidadeLocalizadaID] INTEGER REFERENCES [Cidade]([ID]), 
                      [RedeID] INTEGER REFERENCES [ClienteRede]([ID]));

                    INSERT INTO [main].[Cliente]([rowid], [ID], [Nome], [CnpjInicio], [CnpjTotal], [CidadeID], [Endereco], [Cep], [Telefone], [Email], [Observacoes], [Campo1ID], [Campo2ID], [Campo3ID], [Campo4ID], [Campo5ID], [Latitude], [Longitude], [StatusLocalizacaoID], [PrecisaoLocalizacaoID], [DataUltimaLocalizacao], [DataUltimaTentativa], [StatusUltimaTentativaID], [GooglePlaceID], [RuaLocalizada], [NumeroLocalizado], [BairroLocalizado], [CepLocalizado], [CidadeLocalizadaID])
                    SELECT [rowid], [ID], [Nome], [CnpjInicio], [CnpjTotal], [CidadeID], [Endereco], [Cep], [Telefone], [Email], [Observacoes], [Campo1ID], [Campo2ID], [Campo3ID], [Campo4ID], [Campo5ID], [Latitude], [Longitude], [StatusLocalizacaoID], [PrecisaoLocalizacaoID], [DataUltimaLocalizacao], [DataUltimaTentativa], [StatusUltimaTentativaID], [GooglePlaceID], [RuaLocalizada], [NumeroLocalizado], [BairroLocalizado], [CepLocalizado], [CidadeLocalizadaID]
                    FROM [main].[_sqliteexpert_temp_table_1];

                    DROP TABLE IF EXISTS [main].[_sqliteexpert_temp_table_1];

                    CREATE UNIQUE INDEX [main].[PK_T_Cliente] ON [Cliente]([ID]);

                    RELEASE [sqlite_expert_apply_design_transaction];

                    PRAGMA [main].foreign_keys = 'on';

                    PRAGMA [main].legacy_alter_table = 'off';

;
";

                await ExecuteSqlAsync(query);
            }

            async Task UpdateRecordVersaoDatabase()
            {
                // Must match the Versao of the step listed in AtualizaVersaoBancoAsync; this is
                // the number GetVersaoBanco reads next time.
                var updateVersao = 6;
                var query = $"Update [X_Versao] Set Versao = {updateVersao};";

                await ExecuteSqlAsync(query);
            }

            // Order matters: Cliente's RedeID references ClienteRede, and the version is written
            // last.
            await Task.Run(async () =>
            {
                await CreateTablaClienteRede();
                await ApplyExpectationsToCliente();
                await UpdateRecordVersaoDatabase();
            });
        }

        /// <summary>
        /// Copies the file into the temporary folder under the same file name, overwriting any
        /// earlier copy, and returns the new path.
        /// </summary>
        internal static string AtualizarCopiaBancoOriginal(string _caminhoBanco)
        {
            var file = Path.GetFileName(_caminhoBanco);
            var caminhoBanco = Path.Combine(PastasPadrao.GetPastaTemporaria(), file);

            File.Copy(_caminhoBanco, caminhoBanco, true);

            return caminhoBanco;
        }

        /// <summary>
        /// Replaces the original file with the upgraded copy.
        /// </summary>
        internal static void AtualizaCaminhoBancoOriginal(string caminhoBancoTemporario, string caminhoBancoOriginal)
        {
            File.Copy(caminhoBancoTemporario, caminhoBancoOriginal, true);
        }
    }
}
