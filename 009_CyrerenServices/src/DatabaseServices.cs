/*
 * Wraps SQLite database files behind static calls, each of which opens a connection through
 * DatabaseHelpers, runs one SQL text with Dapper and disposes the connection before returning, so
 * no connection or other state outlives a call apart from the two constants. The generic readers
 * take either a table name or a full query, together with a connection string and the licence key.
 * Migration starts at MigraVersaoBanco: GetVersaoBanco reads X_VERSAO, BancoEstaAtualizado
 * compares the result with VERSAO_ESPERADA_BANCO, and only an older file is copied and handed to
 * AtualizaVersaoBancoAsync. That method runs the schema steps in a fixed order on a single path,
 * stamps the new version number and only then passes the key to DatabaseHelpers.AplicaSenha. The
 * last two regions check a full database for existence and version, and check a demonstration
 * database for an exact row count, or shift its sale dates up to the present.
 */
using System.Data;
using Dapper;
using Newtonsoft.Json;
using Cyreren.Services.Data;
using Cyreren.Services.Helpers;
using static Cyreren.Helpers.Polyfills;

namespace Cyreren.Services
{
    /// <summary>
    /// Stateless apart from two constants; callers supply the path or connection string and the key
    /// on every call, because no connection is cached between calls.
    /// </summary>
    public static class DatabaseServices
    {
        #region Métodos públicos

        #region Obter lista de registros
        /// <summary>
        /// Builds a qualified column list so the selected columns can be restricted. For example,
        /// tabela "Venda" with nomesColunas ["ID", "Nota"] gives "Venda.ID, Venda.Nota", while a
        /// null or empty array gives "Venda.*".
        /// </summary>
        public static async Task<IEnumerable<T>> ListaAsync<T>(string stringConexao, string tabela, string chaveLicenca, string[] nomesColunas = null)
        {
            // Both null and a zero-length array fall back to every column, so passing an empty
            // array never produces an empty select list.
            string listaColunas = nomesColunas == null || nomesColunas.Length == 0
                ? tabela + ".*"
                : string.Join(", ", nomesColunas.Select(nomeColuna => tabela + "." + nomeColuna));

            // The await sits inside the using block, so the connection stays open until Dapper has
            // read all rows and is disposed only after that.
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                return await conexao.QueryAsync<T>($@"Select {listaColunas} From {tabela};");
            }
        }
        /// <summary>
        /// Synchronous form that always selects every column; it has no column-list parameter.
        /// </summary>
        public static IEnumerable<T> Lista<T>(string stringConexao, string tabela, string chaveLicenca)
        {
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                // Dapper's Query buffers by default, so the rows are already in memory when the
                // using block disposes the connection and the returned sequence can still be
                // enumerated afterwards.
                return conexao.Query<T>($@"Select * From {tabela};");
            }
        }
        #endregion

        #region Consultar
        /// <summary>
        /// Runs the caller's SQL text exactly as given. No parameters are bound, so any values must
        /// already be present in the string.
        /// </summary>
        public static async Task<IEnumerable<T>> QueryAsync<T>(string stringConexao, string query, string chaveLicenca)
        {
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                return await conexao.QueryAsync<T>(query);
            }
        }
        /// <summary>
        /// Synchronous twin of QueryAsync; the same buffering lets the result be used after the
        /// connection is disposed.
        /// </summary>
        public static IEnumerable<T> Query<T>(string stringConexao, string query, string chaveLicenca)
        {
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                return conexao.Query<T>(query);
            }
        }
        /// <summary>
        /// Returns the first row as a dynamic object, or null when the query yields no rows.
        /// </summary>
        public static dynamic QueryFirstOrDefault(string stringConexao, string query, string chaveLicenca)
        {
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                return conexao.QueryFirstOrDefault(query);
            }
        }
        /// <summary>
        /// Runs the query for its side effects only; Dapper's scalar result is read and then
        /// discarded, so callers get no value back.
        /// </summary>
        public static void ExecuteScalar(string stringConexao, string query, string chaveLicenca)
        {
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                conexao.ExecuteScalar(query);
            }
        }
        /// <summary>
        /// Dapper's QuerySingle throws when the query returns zero rows or more than one, so
        /// callers must expect an exception rather than a null.
        /// </summary>
        public static dynamic QuerySingle(string stringConexao, string query, string chaveLicenca)
        {
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                return conexao.QuerySingle(query);
            }
        }
        #endregion

        /// <summary>
        /// True as soon as X_Seguranca holds at least one row with Seguranca_Habilitada = 1. An
        /// empty table, or one with no enabled rows, gives false.
        /// </summary>
        public static bool PossuiPermissoesHabilitadas(string stringConexao, string chaveLicenca)
        {
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                return conexao.QueryFirstOrDefault("Select * From X_Seguranca Where Seguranca_Habilitada = 1") != null;
            }
        }
        /// <summary>
        /// Thin pass-through, so callers outside this class can build the same connection string
        /// that MigraVersaoBanco builds internally.
        /// </summary>
        public static string GetConnectionString(string caminhoBanco, string chaveLicenca)
        {
            return DatabaseHelpers.GetConnectionString(caminhoBanco, chaveLicenca);
        }

        #region Controle de versão do banco

        /// <summary>
        /// A database whose version is already current is returned as is, with nothing copied and
        /// nothing changed. Otherwise a copy is taken to a new temporary file; with substituiAtual the
        /// file itself is upgraded (the copy stays as a backup), without it the copy is.
        /// </summary>
        public static async Task<string> MigraVersaoBanco(string caminhoBanco, string chaveLicenca, bool substituiAtual)
        {
            // The version check below needs a connection string built from the path plus the key,
            // which is different from the path-only connections the migration steps open later.
            string connectionString = DatabaseHelpers.GetConnectionString(caminhoBanco, chaveLicenca);
            // Returning here leaves the file untouched and skips the temporary copy completely, so
            // an up-to-date database never gets a backup file.
            if (BancoEstaAtualizado(connectionString, chaveLicenca))
            {
                return caminhoBanco;
            }

            //Realiza backup do atual
            var novoCaminho = Path.GetTempFileName() + ".db";
            // GetTempFileName creates its own empty file, and appending ".db" produces a different
            // path beside it. The overwrite flag lets the copy replace a file already at that
            // path.
            File.Copy(caminhoBanco, novoCaminho, true);

            // Upgrades the current file when it is to be replaced, otherwise the copy, and returns
            // the upgraded one.
            var caminhoAtualizado = substituiAtual ? caminhoBanco : novoCaminho;
            // False is passed so AtualizaVersaoBancoAsync runs the steps directly on
            // caminhoAtualizado without making a second copy of the file.
            await AtualizaVersaoBancoAsync(caminhoAtualizado, chaveLicenca, false);

            // When substituiAtual is false, the caller gets back the path of the upgraded copy and
            // must use it in place of caminhoBanco.
            return caminhoAtualizado;
        }
        /// <summary>
        /// Shared by BancoEstaAtualizado, AtualizaNumeroVersaoBanco and ValidaBancoCompleto. If it
        /// is raised, every file below the new number counts as outdated and gets migrated, and the
        /// migration stamps the new number.
        /// </summary>
        private const int VERSAO_ESPERADA_BANCO = 5;
        /// <summary>
        /// A version equal to or above the expected one counts as current. For example, 4 gives
        /// false and triggers migration, while 5 or 6 gives true.
        /// </summary>
        private static bool BancoEstaAtualizado(string stringConexao, string chaveLicenca)
        {
            int versaoEsperada = VERSAO_ESPERADA_BANCO;
            int versaoAtual = GetVersaoBanco(stringConexao, chaveLicenca);
            return versaoAtual >= versaoEsperada;
        }
        /// <summary>
        /// Reads only the first row of X_VERSAO. An empty table makes ExecuteScalar return null,
        /// which Convert.ToInt32 turns into 0, so such a file is treated as outdated.
        /// </summary>
        private static int GetVersaoBanco(string stringConexao, string chaveLicenca)
        {
            string query = @"Select Versao From X_VERSAO Limit 1;";
            using (var conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                return Convert.ToInt32(conexao.ExecuteScalar(query));
            }
        }
        /// <summary>
        /// Runs every upgrade step in order on one path. With realizaBackupDoBanco the steps run on
        /// a copy placed in the temporary folder, and that copy is written over caminhoBanco only
        /// after all steps succeed. Without it the steps change caminhoBanco directly.
        /// </summary>
        public static async Task AtualizaVersaoBancoAsync(string caminhoBanco, string chaveLicenca, bool realizaBackupDoBanco)
        {
            var caminhoBancoTemporario = RealizaBackupBancoOriginal(caminhoBanco, realizaBackupDoBanco);
            DatabaseHelpers.GetConnectionString(caminhoBancoTemporario, chaveLicenca);
            // The steps are synchronous and each opens its own connection, so they are pushed onto
            // a pool thread as one block and awaited together. An exception from any step ends the
            // block, skips the remaining steps and surfaces through the awaited task.
            await Task.Run(() =>
            {           
                // The three table rebuilds (8, 7, 11) come first and create the VendaCampo,
                // ClienteCampo and ProdutoCampo tables. Step 4 below then registers those same
                // table names in X_Tipos.
                ExecutaModificacao8(caminhoBancoTemporario);
                ExecutaModificacao7(caminhoBancoTemporario);
                ExecutaModificacao11(caminhoBancoTemporario);
                // Step 3 copies the existing Permite_Visualizar_Valor flag into the new columns,
                // so it needs that old column to still be present on X_Usuario.
                ExecutaModificacao3(caminhoBancoTemporario);
                ExecutaModificacao4(caminhoBancoTemporario);
                ExecutaModificacao9(caminhoBancoTemporario);
                AdicionaValoresVendaProduto(caminhoBancoTemporario);
                // The version is stamped only after every schema step has run, so a failed step
                // leaves the old number in place and the file still counts as outdated.
                AtualizaNumeroVersaoBanco(caminhoBancoTemporario);
                // The migration steps open connections with the path alone; the key is handed to
                // AplicaSenha only once the schema and version are final.
                DatabaseHelpers.AplicaSenha(caminhoBancoTemporario, chaveLicenca);

                if (realizaBackupDoBanco)
                {
                    // Replaces the original only at the very end, so an exception in any earlier
                    // step leaves caminhoBanco as it was before.
                    File.Copy(caminhoBancoTemporario, caminhoBanco, true);
                }
            });
        }
        /// <summary>
        /// Without a backup the original path itself is returned and modified in place. With a
        /// backup the copy keeps the original file name inside the temporary folder, so an earlier
        /// copy with the same name is overwritten.
        /// </summary>
        static string RealizaBackupBancoOriginal(string _caminhoBanco, bool _realizaBackupDoBanco)
        {
            if (!_realizaBackupDoBanco)
            {
                return _caminhoBanco;
            }

            string nomeArquivoAtual = Path.GetFileName(_caminhoBanco);
            string caminhoBackup = Path.Combine(PastasPadrao.GetPastaTemporaria(), nomeArquivoAtual);

            File.Copy(_caminhoBanco, caminhoBackup, true);
            return caminhoBackup;
        }

        /// <summary>
        /// Adds the user columns and fills them in. None of the statements checks whether a column
        /// already exists, so running this against a file that already has them throws on the first
        /// Alter.
        /// </summary>
        private static void ExecutaModificacao3(string caminhoBancoTemporario)
        {
            // Each new visibility flag (rentabilidade and values 1 to 5) starts as a copy of the
            // old single Permite_Visualizar_Valor, so users keep their current visibility.
            // Bloqueio_Vendas_Antigas is set to 1 for every user.
            string query = @"
                            Alter Table [X_Usuario] Add Column [Cargo] Varchar(255);
                            Alter Table [X_Usuario] Add Column [Email] Varchar(255);
                            Alter Table [X_Usuario] Add Column [Permite_Visualizar_Rentabilidade] BOOLEAN;
                            Alter Table [X_Usuario] Add Column [Permite_Visualizar_Valor_1] BOOLEAN;
                            Alter Table [X_Usuario] Add Column [Permite_Visualizar_Valor_2] BOOLEAN;
                            Alter Table [X_Usuario] Add Column [Permite_Visualizar_Valor_3] BOOLEAN;
                            Alter Table [X_Usuario] Add Column [Permite_Visualizar_Valor_4] BOOLEAN;
                            Alter Table [X_Usuario] Add Column [Permite_Visualizar_Valor_5] BOOLEAN;
                            Alter Table [X_Usuario] Add Column [Bloqueio_Vendas_Antigas] BOOLEAN;      

                            Update [X_Usuario] Set Permite_Visualizar_Rentabilidade = Permite_Visualizar_Valor;
                            Update [X_Usuario] Set Permite_Visualizar_Valor_1 = Permite_Visualizar_Valor;
                            Update [X_Usuario] Set Permite_Visualizar_Valor_2 = Permite_Visualizar_Valor;
                            Update [X_Usuario] Set Permite_Visualizar_Valor_3 = Permite_Visualizar_Valor;
                            Update [X_Usuario] Set Permite_Visualizar_Valor_4 = Permite_Visualizar_Valor;
                            Update [X_Usuario] Set Permite_Visualizar_Valor_5 = Permite_Visualizar_Valor;
                            Update [X_Usuario] Set Bloqueio_Vendas_Antigas = 1;";

            using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
            {
                conexao.Execute(query);
            }
        }
        /// <summary>
        /// Adds Tabela and Categoria to X_Tipos, classifies the existing rows and inserts new rows
        /// with fixed IDs. Inserting an ID that already exists fails the statement.
        /// </summary>
        private static void ExecutaModificacao4(string caminhoBancoTemporario)
        {
            // Categoria follows the inline SQL comments: 0 sale, 1 sale item, 2 product, 3
            // customer. The update lists include IDs 16 and 19 to 22, which the inserts below add
            // with their Categoria given directly, so those updates only touch such rows if they
            // exist beforehand. Rows 23 to 27 (Valor1 to Valor5) start disabled with no table and
            // match the VendaProduto columns added in AdicionaValoresVendaProduto. Rows 28 to 42
            // name the Campo tables created by steps 8, 11 and 7.
            string query = @"
                        Alter Table[X_Tipos] Add Column[Tabela] Varchar(255);
                        Alter Table[X_Tipos] Add Column[Categoria] Smallint;

                        Update X_Tipos Set Tabela = Nome;

                        Update X_Tipos Set Categoria = 0 Where ID IN (1, 4, 5, 6, 7, 8, 15, 16); -- Venda
                        Update X_Tipos Set Categoria = 1 Where ID IN (19, 20, 21, 22); -- Item da venda
                        Update X_Tipos Set Categoria = 2 Where ID IN (9, 10, 11, 12, 13); -- Produto
                        Update X_Tipos Set Categoria = 3 Where ID IN (2, 3, 14); -- Cliente

                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(16, 'Pedido', 'Pedido', 'Pedidos', 0, 1, 'Venda', 0);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(19, 'Quantidade', 'Quantidade', 'Quantidades', 1, 1, NULL, 1);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(20, 'Quilo', 'Quilo', 'Quilos', 0, 1, NULL, 1);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(21, 'Litro', 'Litro', 'Litros', 0, 1, NULL, 1);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(22, 'Metro', 'Metro', 'Metros', 0, 1, NULL, 1);
                        
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(23, 'Valor1', 'Valor adicional 1', 'Valores adicionais 1', 0, 0, null, 1);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(24, 'Valor2', 'Valor adicional 2', 'Valores adicionais 2', 0, 0, null, 1);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(25, 'Valor3', 'Valor adicional 3', 'Valores adicionais 3', 0, 0, null, 1);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(26, 'Valor4', 'Valor adicional 4', 'Valores adicionais 4', 0, 0, null, 1);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(27, 'Valor5', 'Valor adicional 5', 'Valores adicionais 5', 0, 0, null, 1);

                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(28, 'VendaCampo1', 'Informação de venda 1', 'Informações de vendas 1', 1, 0, 'VendaCampo1', 0);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(29, 'VendaCampo2', 'Informação de venda 2', 'Informações de vendas 2', 1, 0, 'VendaCampo2', 0);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(30, 'VendaCampo3', 'Informação de venda 3', 'Informações de vendas 3', 1, 0, 'VendaCampo3', 0);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(31, 'VendaCampo4', 'Informação de venda 4', 'Informações de vendas 4', 1, 0, 'VendaCampo4', 0);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(32, 'VendaCampo5', 'Informação de venda 5', 'Informações de vendas 5', 1, 0, 'VendaCampo5', 0);

                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(33, 'ProdutoCampo1', 'Informação de produto 1', 'Informações de produtos 1', 1, 0, 'ProdutoCampo1', 2);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(34, 'ProdutoCampo2', 'Informação de produto 2', 'Informações de produtos 2', 1, 0, 'ProdutoCampo2', 2);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(35, 'ProdutoCampo3', 'Informação de produto 3', 'Informações de produtos 3', 1, 0, 'ProdutoCampo3', 2);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(36, 'ProdutoCampo4', 'Informação de produto 4', 'Informações de produtos 4', 1, 0, 'ProdutoCampo4', 2);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(37, 'ProdutoCampo5', 'Informação de produto 5', 'Informações de produtos 5', 1, 0, 'ProdutoCampo5', 2);

                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(38, 'ClienteCampo1', 'Informação de cliente 1', 'Informações de clientes 1', 1, 0, 'ClienteCampo1', 3);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(39, 'ClienteCampo2', 'Informação de cliente 2', 'Informações de clientes 2', 1, 0, 'ClienteCampo2', 3);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(40, 'ClienteCampo3', 'Informação de cliente 3', 'Informações de clientes 3', 1, 0, 'ClienteCampo3', 3);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(41, 'ClienteCampo4', 'Informação de cliente 4', 'Informações de clientes 4', 1, 0, 'ClienteCampo4', 3);
                        Insert Into X_Tipos(ID, Nome, Descricao_Singular, Descricao_Plural, Genero, Habilitado, Tabela, Categoria)
                        Values(42, 'ClienteCampo5', 'Informação de cliente 5', 'Informações de clientes 5', 1, 0, 'ClienteCampo5', 3);";

            using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
            {
                conexao.Execute(query);
            }
        }
        /// <summary>
        /// Unlike the other steps it deletes before inserting, so it can be run again and always
        /// leaves exactly these four rows, with IDs 1 to 4.
        /// </summary>
        private static void ExecutaModificacao9(string caminhoBancoTemporario)
        {
            string query = @"
                        Delete From PrecisaoLocalizacao;
                        Insert Into PrecisaoLocalizacao(ID, Nome) Values(1, 'Exata');
                        Insert Into PrecisaoLocalizacao(ID, Nome) Values(2, 'Aproximada');
                        Insert Into PrecisaoLocalizacao(ID, Nome) Values(3, 'Cidade');
                        Insert Into PrecisaoLocalizacao(ID, Nome) Values(4, 'NaoLocalizacao');
                      ";
            using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
            {
                conexao.Execute(query);
            }
        }
        /// <summary>
        /// Adds five nullable REAL columns to VendaProduto. Existing rows get null in each of them,
        /// since no default or update follows.
        /// </summary>
        private static void AdicionaValoresVendaProduto(string caminhoBancoTemporario)
        {
            string query = @"
                    ALTER TABLE VendaProduto ADD COLUMN Valor1 REAL;
                    ALTER TABLE VendaProduto ADD COLUMN Valor2 REAL;
                    ALTER TABLE VendaProduto ADD COLUMN Valor3 REAL;
                    ALTER TABLE VendaProduto ADD COLUMN Valor4 REAL;
                    ALTER TABLE VendaProduto ADD COLUMN Valor5 REAL;
                ";
            using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
            {
                conexao.Execute(query);
            }
        }
        /// <summary>
        /// Writes the constant into every X_Versao row. After this, GetVersaoBanco returns
        /// VERSAO_ESPERADA_BANCO and BancoEstaAtualizado reports true.
        /// </summary>
        private static void AtualizaNumeroVersaoBanco(string caminhoBancoTemporario)
        {
            string query = $"Update [X_Versao] Set Versao = {VERSAO_ESPERADA_BANCO};";
            using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
            {
                conexao.Execute(query);
            }
        }

        /// <summary>
        /// Adds five lookup tables for sales and links Venda to them. Its three local steps run in
        /// the order called at the bottom, because each depends on the one before.
        /// </summary>
        private static void ExecutaModificacao8(string caminhoBancoTemporario)
        {
            void CriarTabelasVendaCampo()
            {
                // Each pass builds and runs one table on a fresh connection. For example, i = 2
                // creates VendaCampo2 with key PK_T_VendaCampo2 and the unique index
                // Id_VendaCampo2.
                for (int i = 1; i <= 5; i++)
                {
                    var queryCriacaoTabelasVendaCampo = $@"
                            CREATE TABLE [VendaCampo{i}](
                                [ID] INTEGER CONSTRAINT [PK_T_VendaCampo{i}] PRIMARY KEY NOT NULL UNIQUE, 
                                [Nome] VARCHAR(50) NOT NULL UNIQUE);
                            CREATE UNIQUE INDEX [Id_VendaCampo{i}]
                            ON [VendaCampo{i}]([ID]);
                        ";

                    using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                    {
                        conexao.Execute(queryCriacaoTabelasVendaCampo);
                    }
                }
            }
            // SQLite cannot add foreign-key columns to Venda in place, so the table is rebuilt:
            // rename it aside, create the new shape, copy the rows, then drop the old table.
            void AlteraTabelaVenda()
            {
                // Legacy rename mode and foreign_keys off keep other tables' references on the
                // name Venda while the old table is renamed away. The savepoint makes the whole
                // rebuild commit as one unit at RELEASE. The indexes are dropped first because
                // they would travel with the renamed table, and their names could not be reused
                // until that table was dropped. The copy keeps rowid and the old columns, so
                // Campo1ID to Campo5ID start as null.
                string query = @"
                        PRAGMA [main].legacy_alter_table = 'on';
                        PRAGMA [main].foreign_keys = 'off';
                        SAVEPOINT [sqlite_expert_apply_design_transaction];

                        DROP INDEX [main].[Cliente_p];
                        DROP INDEX [main].[Segmento_p];
                        DROP INDEX [main].[Regiao_p];
                        DROP INDEX [main].[Id_Pedido_Venda];
                        DROP INDEX [main].[Unidade_p];
                        DROP INDEX [main].[Coringa_p];
                        DROP INDEX [main].[Canal_p];
                        DROP INDEX [main].[Gerente_p];
                        DROP INDEX [main].[Representante_p];
                        ALTER TABLE [main].[Venda] RENAME TO [_sqliteexpert_temp_table_1];

                        CREATE TABLE [main].[Venda](
                          [ID] INTEGER CONSTRAINT [PK_T_Pedido_Venda] PRIMARY KEY NOT NULL UNIQUE, 
                          [FilialID] INTEGER CONSTRAINT [FK_T_Pedido_Venda_T_Unidade] REFERENCES [Filial]([ID]), 
                          [RegiaoID] INTEGER CONSTRAINT [FK_T_Pedido_Venda_T_Regiao] REFERENCES [Regiao]([ID]), 
                          [GerenteID] INTEGER CONSTRAINT [FK_T_Pedido_Venda_T_Gerente] REFERENCES [Gerente]([ID]), 
                          [RepresentanteID] INTEGER CONSTRAINT [FK_T_Pedido_Venda_T_Representante] REFERENCES [Representante]([ID]), 
                          [CanalID] INTEGER CONSTRAINT [FK_T_Pedido_Venda_T_Canal] REFERENCES [Canal]([ID]), 
                          [SegmentoID] INTEGER CONSTRAINT [FK_T_Pedido_Venda_T_Segmento] REFERENCES [Segmento]([ID]), 
                          [ClienteID] INTEGER NOT NULL CONSTRAINT [FK_T_Pedido_Venda_T_Cliente] REFERENCES [Cliente]([ID]), 
                          [CoringaID] INTEGER CONSTRAINT [FK_T_Pedido_Venda_T_Coringa] REFERENCES [Coringa]([ID]), 
                          [Emissao] DATE NOT NULL, 
                          [Nota] VARCHAR(50), 
                          [Campo1ID] INTEGER REFERENCES [VendaCampo1]([ID]), 
                          [Campo2ID] INTEGER REFERENCES [VendaCampo2]([ID]), 
                          [Campo3ID] INTEGER REFERENCES [VendaCampo3]([ID]), 
                          [Campo4ID] INTEGER REFERENCES [VendaCampo4]([ID]), 
                          [Campo5ID] INTEGER REFERENCES [VendaCampo5]([ID]));

                        INSERT INTO [main].[Venda]([rowid], [ID], [FilialID], [RegiaoID], [GerenteID], [RepresentanteID], [CanalID], [SegmentoID], [ClienteID], [CoringaID], [Emissao], [Nota])
                        SELECT [rowid], [ID], [FilialID], [RegiaoID], [GerenteID], [RepresentanteID], [CanalID], [SegmentoID], [ClienteID], [CoringaID], [Emissao], [Nota]
                        FROM [main].[_sqliteexpert_temp_table_1];

                        DROP TABLE IF EXISTS [main].[_sqliteexpert_temp_table_1];

                        CREATE INDEX [main].[Cliente_p] ON [Venda]([ClienteID]);
                        CREATE INDEX [main].[Segmento_p] ON [Venda]([SegmentoID]);
                        CREATE INDEX [main].[Regiao_p] ON [Venda]([RegiaoID]);
                        CREATE UNIQUE INDEX [main].[Id_Pedido_Venda] ON [Venda]([ID]);
                        CREATE INDEX [main].[Unidade_p] ON [Venda]([FilialID]);
                        CREATE INDEX [main].[Coringa_p] ON [Venda]([CoringaID]);
                        CREATE INDEX [main].[Canal_p] ON [Venda]([CanalID]);
                        CREATE INDEX [main].[Gerente_p] ON [Venda]([GerenteID]);
                        CREATE INDEX [main].[Representante_p] ON [Venda]([RepresentanteID]);
                        RELEASE [sqlite_expert_apply_design_transaction];
                        PRAGMA [main].foreign_keys = 'on';
                        PRAGMA [main].legacy_alter_table = 'off';
                        ";

                using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                {
                    conexao.Execute(query);
                }
            }
            // Row 1 is inserted into each VendaCampo table and every sale is pointed at it. After
            // this step no Venda row is left with a null Campo id.
            void PopulaTabelasVendaCampo()
            {
                var query = @"
                            Insert Into VendaCampo1(ID, Nome) Values(1, '');
                            Insert Into VendaCampo2(ID, Nome) Values(1, '');
                            Insert Into VendaCampo3(ID, Nome) Values(1, '');
                            Insert Into VendaCampo4(ID, Nome) Values(1, '');
                            Insert Into VendaCampo5(ID, Nome) Values(1, '');

                            Update Venda Set
                            Campo1ID = 1,
                            Campo2ID = 1,
                            Campo3ID = 1,
                            Campo4ID = 1,
                            Campo5ID = 1;";

                using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                {
                    conexao.Execute(query);
                }
            }

            // Create, rebuild, populate: the rebuild refers to the tables created first, and the
            // populate step fills both the new tables and the new Venda columns.
            CriarTabelasVendaCampo();
            AlteraTabelaVenda();
            PopulaTabelasVendaCampo();
        }
        /// <summary>
        /// Same three-stage pattern as ExecutaModificacao8, applied to Cliente and the ClienteCampo
        /// tables.
        /// </summary>
        private static void ExecutaModificacao7(string caminhoBancoTemporario)
        {
            void CriarTabelasClienteCampo()
            {
                for (int i = 1; i <= 5; i++)
                {
                    var query = $@"
                            CREATE TABLE [ClienteCampo{i}](
                                [ID] INTEGER CONSTRAINT [PK_T_ClienteCampo{i}] PRIMARY KEY NOT NULL UNIQUE, 
                                [Nome] VARCHAR(50) NOT NULL UNIQUE);
                            CREATE UNIQUE INDEX [Id_ClienteCampo{i}]
                            ON [ClienteCampo{i}]([ID]);
                        ";

                    using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                    {
                        conexao.Execute(query);
                    }
                }
            }
            void AlteraTabelaCliente()
            {
                // Besides adding Campo1ID to Campo5ID, the rebuild renames the old Numero column:
                // its values are copied into NumeroLocalizado. Columns that did not exist before
                // start with their declared default (1 for both status ids, 0 for coordinates) or
                // null, because the insert does not list them.
                var query = @"
                        PRAGMA [main].legacy_alter_table = 'on';
                        PRAGMA [main].foreign_keys = 'off';
                        SAVEPOINT [sqlite_expert_apply_design_transaction];

                        DROP INDEX [main].[PK_T_Cliente];

                        ALTER TABLE [main].[Cliente] RENAME TO [_sqliteexpert_temp_table_1];

                        CREATE TABLE [Cliente](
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
                          [CidadeLocalizadaID] INTEGER REFERENCES [Cidade]([ID]));

                        INSERT INTO [main].[Cliente]([rowid], [ID], [Nome], [CnpjInicio], [CnpjTotal], [CidadeID], [Endereco], [NumeroLocalizado], [Cep], [Latitude], [Longitude], [Telefone], [Email], [Observacoes], [StatusLocalizacaoID], [PrecisaoLocalizacaoID])
                        SELECT [rowid], [ID], [Nome], [CnpjInicio], [CnpjTotal], [CidadeID], [Endereco], [Numero], [Cep], [Latitude], [Longitude], [Telefone], [Email], [Observacoes], [StatusLocalizacaoID], [PrecisaoLocalizacaoID]
                        FROM [main].[_sqliteexpert_temp_table_1];

                        DROP TABLE IF EXISTS [main].[_sqliteexpert_temp_table_1];
                        CREATE UNIQUE INDEX [main].[PK_T_Cliente] ON [Cliente]([ID]);
                        RELEASE [sqlite_expert_apply_design_transaction];
                        PRAGMA [main].foreign_keys = 'on';
                        PRAGMA [main].legacy_alter_table = 'off';";
                using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                {
                    conexao.Execute(query);
                }
            }
            // Same pattern as the sales populate step: every customer is pointed at row 1 of each
            // ClienteCampo table.
            void PopulaTabelasClienteCampo()
            {
                var query = @"
                            Insert Into ClienteCampo1(ID, Nome) Values(1, '');
                            Insert Into ClienteCampo2(ID, Nome) Values(1, '');
                            Insert Into ClienteCampo3(ID, Nome) Values(1, '');
                            Insert Into ClienteCampo4(ID, Nome) Values(1, '');
                            Insert Into ClienteCampo5(ID, Nome) Values(1, '');

                            Update Cliente Set
                            Campo1ID = 1,
                            Campo2ID = 1,
                            Campo3ID = 1,
                            Campo4ID = 1,
                            Campo5ID = 1;";
                using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                {
                    conexao.Execute(query);
                }
            }

            CriarTabelasClienteCampo();
            AlteraTabelaCliente();
            PopulaTabelasClienteCampo();
        }
        /// <summary>
        /// Same three-stage pattern for Produto and the ProdutoCampo tables.
        /// </summary>
        private static void ExecutaModificacao11(string caminhoBancoTemporario)
        {
            void CriarTabelasProdutoCampo()
            {
                for (int i = 1; i <= 5; i++)
                {
                    // The names are built once per pass. For example, i = 3 gives table
                    // ProdutoCampo3 with index Id_ProdutoCampo3.
                    string nomeTabela = $"ProdutoCampo{i}";
                    string nomeCampoId = $"Id_ProdutoCampo{i}";
                    var query = $@"
                            CREATE TABLE [{nomeTabela}](
                                [ID] INTEGER CONSTRAINT [PK_T_ProdutoCampo{i}] PRIMARY KEY NOT NULL UNIQUE, 
                                [Nome] VARCHAR(50) NOT NULL UNIQUE);
                            CREATE UNIQUE INDEX [{nomeCampoId}]
                            ON [{nomeTabela}]([ID]);
                        ";

                    using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                    {
                        conexao.Execute(query);
                    }
                }
            }
            void AlteraTabelaProduto()
            {
                // The five Produto indexes are dropped before the rename and recreated under the
                // same names afterwards. Only the six existing columns are copied, so the Campo
                // ids start as null until the populate step fills them.
                var query = @"
                            PRAGMA [main].legacy_alter_table = 'on';
                            PRAGMA [main].foreign_keys = 'off';
                            SAVEPOINT [sqlite_expert_apply_design_transaction];

                            DROP INDEX [main].[idx_Grupo];
                            DROP INDEX [main].[idx_linha];
                            DROP INDEX [main].[idc_Subgrupo];
                            DROP INDEX [main].[idx_Marca];
                            DROP INDEX [main].[Id_Produto];

                            ALTER TABLE [main].[Produto] RENAME TO [_sqliteexpert_temp_table_1];

                            CREATE TABLE [main].[Produto](
                              [ID] INTEGER CONSTRAINT [PK_T_Produto] PRIMARY KEY NOT NULL UNIQUE, 
                              [Nome] VARCHAR(50) NOT NULL, 
                              [GrupoID] INTEGER CONSTRAINT [FK_T_Produto_T_Grupo] REFERENCES [Grupo]([ID]), 
                              [LinhaID] INTEGER CONSTRAINT [FK_T_Produto_T_Linha] REFERENCES [Linha]([ID]), 
                              [MarcaID] INTEGER CONSTRAINT [FK_T_Produto_T_Marca] REFERENCES [Marca]([ID]), 
                              [SubgrupoID] INTEGER CONSTRAINT [FK_T_Produto_T_Grupo2] REFERENCES [Subgrupo]([ID]), 
                              [Campo1ID] INTEGER REFERENCES [ProdutoCampo1]([ID]), 
                              [Campo2ID] INTEGER REFERENCES [ProdutoCampo2]([ID]), 
                              [Campo3ID] INTEGER REFERENCES [ProdutoCampo3]([ID]), 
                              [Campo4ID] INTEGER REFERENCES [ProdutoCampo4]([ID]), 
                              [Campo5ID] INTEGER REFERENCES [ProdutoCampo5]([ID]));

                            INSERT INTO [main].[Produto]([rowid], [ID], [Nome], [GrupoID], [LinhaID], [MarcaID], [SubgrupoID])
                            SELECT [rowid], [ID], [Nome], [GrupoID], [LinhaID], [MarcaID], [SubgrupoID]
                            FROM [main].[_sqliteexpert_temp_table_1];

                            DROP TABLE IF EXISTS [main].[_sqliteexpert_temp_table_1];

                            CREATE INDEX [main].[idx_Grupo] ON [Produto]([GrupoID]);
                            CREATE INDEX [main].[idx_linha] ON [Produto]([LinhaID]);
                            CREATE INDEX [main].[idc_Subgrupo] ON [Produto]([SubgrupoID]);
                            CREATE INDEX [main].[idx_Marca] ON [Produto]([MarcaID]);
                            CREATE UNIQUE INDEX [main].[Id_Produto] ON [Produto]([ID]);

                            RELEASE [sqlite_expert_apply_design_transaction];
                            PRAGMA [main].foreign_keys = 'on';
                            PRAGMA [main].legacy_alter_table = 'off';";
                using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                {
                    conexao.Execute(query);
                }
            }
            // Every product is pointed at row 1 of each ProdutoCampo table, just inserted.
            void PopulaTabelasProdutoCampo()
            {
                var query = @"
                            Insert Into ProdutoCampo1(ID, Nome) Values(1, '');
                            Insert Into ProdutoCampo2(ID, Nome) Values(1, '');
                            Insert Into ProdutoCampo3(ID, Nome) Values(1, '');
                            Insert Into ProdutoCampo4(ID, Nome) Values(1, '');
                            Insert Into ProdutoCampo5(ID, Nome) Values(1, '');

                            Update Produto Set
                            Campo1ID = 1,
                            Campo2ID = 1,
                            Campo3ID = 1,
                            Campo4ID = 1,
                            Campo5ID = 1;";
                using (var conexao = DatabaseHelpers.GetConnection(caminhoBancoTemporario))
                {
                    conexao.Execute(query);
                }
            }

            CriarTabelasProdutoCampo();
            AlteraTabelaProduto();
            PopulaTabelasProdutoCampo();
        }
        #endregion

        #region Confere existência e atualização do banco de demonstração
        /// <summary>
        /// The exact VendaProduto row count that ValidaBancoDemonstracao requires; a single row
        /// more or fewer makes the check fail.
        /// </summary>
        private const int REGISTROS_BANCO_DEMONSTRACAO = 21094;
        /// <summary>
        /// Moves the demonstration sales forward in time. Any exception, including a missing file
        /// or a missing table, is caught and ignored, so the call returns normally either way.
        /// </summary>
        public static void AtualizaDataBancoDemo(string caminhoBancoDemo)
        {
            try
            {
                using (var conn = DatabaseHelpers.GetConnection(caminhoBancoDemo, ""))
                {
                    // Every emissao moves by the same whole number of days: the gap between today
                    // and the latest emissao, minus one. For example, if the latest sale is 30
                    // days before today, every row moves forward 29 days and the latest lands on
                    // yesterday, with the spacing between sales unchanged.
                    conn.ExecuteScalar(@"
                        update venda
                        set emissao = date(
                            emissao,
                            (select 
                                    printf('+%d day', julianday(date()) - julianday(max(emissao)) - 1)
                            from venda)
                        )");
                }
            }
            catch (Exception) { }
        }
        #endregion

        #region Valida banco
        /// <summary>
        /// The null and blank checks throw before anything touches the disk. The status results
        /// follow a fixed order: missing file first, then any failure while opening or reading
        /// (Corrompido), then the version comparison.
        /// </summary>
        public static eStatusBancoCompleto ValidaBancoCompleto(string caminho, string chaveLicenca)
        {
            if (string.IsNullOrWhiteSpace(caminho)) throw new ArgumentNullException(nameof(caminho));
            if (string.IsNullOrWhiteSpace(chaveLicenca)) throw new ArgumentNullException(nameof(chaveLicenca));

            if (!File.Exists(caminho))
            {
                return eStatusBancoCompleto.NaoEncontrado;
            }
            try
            {
                using (var conn = DatabaseHelpers.GetConnection(caminho, chaveLicenca))
                {
                    // The key is transformed by CriptografiaHelpers before it is passed as the
                    // second argument to RetornarValor.
                    string criptografia = CriptografiaHelpers.CriptografarSemVolta(chaveLicenca);
                    var query = $"SELECT VERSAO FROM X_VERSAO LIMIT 1;";

                    // Uses the same threshold as BancoEstaAtualizado, so a file reported as
                    // Desatualizado here is one that MigraVersaoBanco would upgrade.
                    int versao = Convert.ToInt32(conn.RetornarValor(query, criptografia));
                    if (versao < VERSAO_ESPERADA_BANCO)
                        return eStatusBancoCompleto.Desatualizado;

                    return eStatusBancoCompleto.Valido;
                }
            }
            catch (Exception)
            {
                // Any exception counts as corruption, including one thrown while converting the
                // version value.
                return eStatusBancoCompleto.Corrompido;
            }
        }
        /// <summary>
        /// File.Exists returns false for a null or empty path, so such input gives NaoEncontrado
        /// rather than an exception.
        /// </summary>
        public static eStatusBancoDemonstracao ValidaBancoDemonstracao(string caminho)
        {
            if (!File.Exists(caminho))
            {
                return eStatusBancoDemonstracao.NaoEncontrado;
            }
            try
            {
                using (var conn = DatabaseHelpers.GetConnectionByFilePath(caminho))
                {
                    // Counting every VendaProduto row is the whole integrity test. Only the exact
                    // expected count is Valido, and any other count is Adulterado.
                    int count = Convert.ToInt32(conn.RetornarValor($"SELECT COUNT(*) FROM VENDAPRODUTO;", ""));
                    if (count != REGISTROS_BANCO_DEMONSTRACAO)
                        return eStatusBancoDemonstracao.Adulterado;

                    return eStatusBancoDemonstracao.Valido;
                }
            }
            catch
            {
                // Any failure to open the file or to read the count maps to Corrompido.
                return eStatusBancoDemonstracao.Corrompido;
            }
        }
        #endregion

        #endregion
    }
}
