/*
 * Wraps Dapper calls against SQLite databases reached through SQLiteWrapper's DatabaseHelpers, and
 * checks and upgrades their schema. Every public query method opens its own connection, runs the
 * given SQL and disposes the connection before returning, so nothing is shared between calls.
 * ValidaBanco classifies a file as missing, corrupt, outdated or valid, with a separate row-count
 * check for the demonstration file. AtualizaVersaoBancoAsync runs a fixed chain of schema steps on
 * a thread-pool thread and writes VERSAO_ESPERADA_BANCO into X_Versao last. It can work on a copy
 * in the temp folder and copy the finished file back.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading.Tasks;
using System.Linq;
using SQLiteWrapper.Helpers;
using static SQLiteWrapper.Helpers.DatabaseHelpers;

using static SQLiteWrapper.Helpers.DatabaseExtensions;
using Cyreren.Core.Data;
using SQLiteWrapper;

namespace Cyreren.Core.Services
{
    /// <summary>
    /// Holds no fields, only two constants, so no data is kept from one call to the next.
    /// </summary>
    public static class DatabaseServices
    {
        /// <summary>
        /// Exact number of VENDAPRODUTO rows ValidaBanco requires of the demonstration file; any
        /// other count, higher or lower, yields DemonstracaoAdulterado.
        /// </summary>
        private const int REGISTROS_BANCO_DEMONSTRACAO = 21094;
        /// <summary>
        /// Schema version this code writes and checks. BancoEstaAtualizado requires equality with
        /// it, while ValidaBanco only treats lower values as outdated, so a file reporting version
        /// 6 is CompletoValido there but does not count as up to date in
        /// AtualizaBancoSeNecessarioAsync.
        /// </summary>
        private const int VERSAO_ESPERADA_BANCO = 5;
        
        /// <summary>
        /// True only when X_VERSAO holds exactly VERSAO_ESPERADA_BANCO; exceptions from opening or
        /// querying the file reach the caller.
        /// </summary>
        private static bool BancoEstaAtualizado(string stringConexao)
        {
            return GetVersaoBanco(stringConexao) == VERSAO_ESPERADA_BANCO;
        }

        private static int GetVersaoBanco(string stringConexao)
        {
            // With LIMIT 1 and no ORDER BY, a table holding several rows gives whichever row
            // SQLite returns first.
            var sql = "Select Versao From X_VERSAO Limit 1;";

            using (var conexao = GetConnection(stringConexao))
            {
                // Convert.ToInt32 turns a null scalar, as from an empty X_VERSAO, into 0, which
                // never equals the expected version, so an empty table counts as outdated; a
                // DBNull value throws InvalidCastException instead.
                return Convert.ToInt32(conexao.ExecuteScalar(sql));
            }
        }

        /// <summary>
        /// Returns every row and column of the named table mapped to T. The table name goes
        /// straight into the SQL text, so it must be a valid table identifier for that database.
        /// </summary>
        public static async Task<IEnumerable<T>> ListaAsync<T>(string stringConexao, string tabela)
        {
            using (var conexao = DatabaseHelpers.GetConnection(stringConexao))
            {
                // Awaiting inside the using keeps the connection open until Dapper has read the
                // rows. Dapper buffers results by default, so the returned sequence needs no open
                // connection afterwards.
                return await conexao.QueryAsync<T>($"Select * From {tabela};");
            }
        }

        public static IEnumerable<T> Lista<T>(string stringConexao, string tabela)
        {
            using (var conexao = DatabaseHelpers.GetConnection(stringConexao))
            {
                // Dapper's default buffered mode reads all rows into a list before returning,
                // which is why the connection can be disposed right after this line.
                return conexao.Query<T>($"Select * From {tabela};");
            }
        }

        /// <summary>
        /// Runs caller-supplied SQL without parameters and maps each row to T; the connection is
        /// disposed only after the awaited read finishes.
        /// </summary>
        public static async Task<IEnumerable<T>> QueryAsync<T>(string stringConexao, string query)
        {
            using (var conexao = DatabaseHelpers.GetConnection(stringConexao))
            {
                return await conexao.QueryAsync<T>(query);
            }
        }

        public static IEnumerable<T> Query<T>(string stringConexao, string query)
        {
            using (var conexao = DatabaseHelpers.GetConnection(stringConexao))
            {
                return conexao.Query<T>(query);
            }
        }

        /// <summary>
        /// Returns Dapper's dynamic row for the first result, or null when the query yields no
        /// rows; any further rows are ignored.
        /// </summary>
        public static object QueryFirstOrDefault(string stringConexao, string query)
        {
            using (var conexao = DatabaseHelpers.GetConnection(stringConexao))
            {
                return conexao.QueryFirstOrDefault(query);
            }
        }

        /// <summary>
        /// Runs the SQL for its side effects only; the scalar Dapper returns is discarded, so
        /// callers get neither a result nor an affected-row count.
        /// </summary>
        public static void ExecuteScalar(string stringConexao, string query)
        {
            using (var conexao = DatabaseHelpers.GetConnection(stringConexao))
            {
                conexao.ExecuteScalar(query);
            }
        }

        /// <summary>
        /// Dapper's QuerySingle throws when the query returns zero rows or more than one, so
        /// callers get an exception rather than null.
        /// </summary>
        public static object QuerySingle(string stringConexao, string query)
        {
            using (var conexao = DatabaseHelpers.GetConnection(stringConexao))
            {
                return conexao.QuerySingle(query);
            }
        }

        /// <summary>
        /// True when at least one X_Seguranca row has Seguranca_Habilitada = 1; an empty table or
        /// rows with other values give false.
        /// </summary>
        public static bool PossuiPermissoesHabilitadas(string stringConexao)
        {
            using (var conexao = DatabaseHelpers.GetConnection(stringConexao))
            {
                return (conexao.QueryFirstOrDefault("Select * From X_Seguranca Where Seguranca_Habilitada = 1") != null);
            }
        }

        /// <summary>
        /// Builds the connection string from path and key, then defers to the overload above.
        /// </summary>
        public static bool PossuiPermissoesHabilitadas(string caminhoBanco, string chaveLicenca)
        {
            return PossuiPermissoesHabilitadas(DatabaseHelpers.GetConnectionString(caminhoBanco, chaveLicenca));
        }

        /// <summary>
        /// Returns exactly what DatabaseHelpers.GetConnectionString gives for the same arguments.
        /// </summary>
        public static string GetConnectionString(string caminhoBanco, string chaveLicenca)
        {
            return DatabaseHelpers.GetConnectionString(caminhoBanco, chaveLicenca);
        }

        public static async Task<string> AtualizaBancoSeNecessarioAsync(string caminhoBanco, string chaveLicenca, bool substituiAtual)
        {
            var stringConexao = DatabaseHelpers.GetConnectionString(caminhoBanco, chaveLicenca);

            // A file already reporting the expected version comes back under its own path, and
            // nothing is copied or changed.
            if (BancoEstaAtualizado(stringConexao))
            {
                return caminhoBanco;
            }

            // Path.GetTempFileName creates an empty file and returns its name; appending .db gives
            // a second, distinct path, which File.Copy then creates or overwrites.
            var novoCaminho = Path.GetTempFileName() + ".db";
            // The copy is taken before the upgrade below, so it holds the file as it was at the
            // old version.
            File.Copy(caminhoBanco, novoCaminho, true);

            // The upgrade runs on caminhoBanco itself with realizaBackupDoBanco false, so
            // AtualizaVersaoBancoAsync changes that file in place; its exceptions reach this
            // method's caller.
            await AtualizaVersaoBancoAsync(caminhoBanco, chaveLicenca, false);

            // When substituiAtual is true the caller receives the path of the copy made above;
            // otherwise the path of the file just upgraded.
            if (substituiAtual)
                return novoCaminho;
            else
                return caminhoBanco;
        }

        /// <summary>
        /// Shifts every sale date in venda by the same number of days so that the newest Emissao
        /// lands on the day before today, keeping the gaps between sales.
        /// </summary>
        public static void AtualizaDataBancoDemo(string caminhoBancoDemo)
        {
            try
            {
                using (IDbConnection conexao = DatabaseHelpers.GetConnection(caminhoBancoDemo, ""))
                {
                    // The subquery does not depend on the row being updated and yields one offset
                    // for the whole table. Example: newest Emissao 10 days before date() gives a
                    // julianday difference of 10, minus 1 is 9, so each row gets date(emissao, '+9
                    // day'); a newest date already equal to yesterday gives '+0 day'. An empty
                    // venda table updates nothing.
                    conexao.ExecuteScalar(@"
                        update venda
                        set emissao = date(
                            emissao,
                            (select 
                                    printf('+%d day', julianday(date()) - julianday(max(emissao)) - 1)
                            from venda)
                        )");
                }
            }
            catch (Exception ex)
            {
                // Any failure is written to the console and swallowed, so the caller cannot tell
                // whether the dates moved.
                Console.WriteLine("Erro ao atualizar data do banco de demonstração: " + ex.Message);
            }
        }

        /// <summary>
        /// Classifies a database file without changing it: the demonstration branch checks a row
        /// count, the full branch checks the schema version. In both, a missing file is reported
        /// before any connection is attempted, and any exception while opening or reading maps to
        /// the corrupt status.
        /// </summary>
        public static Data.eStatusBanco ValidaBanco(string caminho, string chaveLicenca, bool demonstracao)
        {
            if (demonstracao)
            {
                // Checked first, so the corrupt status below only ever describes a file that
                // exists.
                if (!File.Exists(caminho))
                {
                    return Data.eStatusBanco.DemonstracaoNaoEncontrado; // Modelo de demonstração não encontrado
                }

                try
                {
                    using (var banco = DatabaseHelpers.GetConnection(caminho, chaveLicenca))
                    {
                        // Example: a file with exactly 21094 VENDAPRODUTO rows is
                        // DemonstracaoValido; deleting or adding a single sale item makes it
                        // DemonstracaoAdulterado.
                        var registrosBanco = Convert.ToInt32(banco.RetornarValor("SELECT COUNT(*) FROM VENDAPRODUTO;"));

                        if (registrosBanco != REGISTROS_BANCO_DEMONSTRACAO)
                        {
                            return Data.eStatusBanco.DemonstracaoAdulterado; // Modelo de demonstração foi adulterado
                        }
                        else
                        {
                            return Data.eStatusBanco.DemonstracaoValido; // Modelo de demonstração válido
                        }
                    }
                }
                catch
                {
                    // The exception is dropped without logging, unlike in the full branch below.
                    return Data.eStatusBanco.DemonstracaoCorrompido; // Modelo de demonstração corrompido
                }
            }
            else
            {
                if (!File.Exists(caminho))
                {
                    return Data.eStatusBanco.CompletoNaoEncontrado; // Banco de dados não encontrado
                }

                try
                {
                    using (var banco = DatabaseHelpers.GetConnection(caminho, chaveLicenca))
                    {
                        // Reads through the RetornarValor extension on the open connection rather
                        // than through GetVersaoBanco; if it yields null, Convert.ToInt32 gives 0,
                        // which is reported as outdated.
                        var versao = Convert.ToInt32(banco.RetornarValor("SELECT VERSAO FROM X_VERSAO LIMIT 1;"));

                        // Example: version 4 gives CompletoDesatualizado; 5 or any higher number
                        // gives CompletoValido.
                        if (versao < VERSAO_ESPERADA_BANCO)
                        {
                            return Data.eStatusBanco.CompletoDesatualizado; // Banco de dados desatualizado
                        }
                        else
                        {
                            return Data.eStatusBanco.CompletoValido; // Banco de dados válido
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Concatenating the exception calls ex.ToString(), so the console gets the
                    // type, message and stack trace, not just the message.
                    Console.WriteLine("Erro ao abrir banco de dados: " + ex);

                    return Data.eStatusBanco.CompletoCorrompido; // Banco de dados corrompido
                }
            }
        }

        /// <summary>
        /// Brings a database up to VERSAO_ESPERADA_BANCO. The local functions share connString and
        /// both paths through closure. Each schema step opens its own connection, so no single
        /// transaction spans the steps, and a failure partway leaves earlier steps applied to the
        /// working file. The whole chain runs inside Task.Run at the end of the method.
        /// </summary>
        public static async Task AtualizaVersaoBancoAsync(string caminhoBanco, string chaveLicenca, bool realizaBackupDoBanco)
        {
            // Calls a local function declared further down, which C# allows. With backup on, the
            // work happens on a copy in the temp folder; with it off, directly on caminhoBanco.
            var caminhoBancoTemporario = DefineCaminhoBancoTemporario(caminhoBanco);

            // Every step connects through this string, so all of them act on
            // caminhoBancoTemporario and never on the other path.
            var connString = DatabaseHelpers.GetConnectionString(caminhoBancoTemporario, chaveLicenca);

            string RealizaBackupBanco(string _caminhoBanco)
            {
                string nomeArquivo = Path.GetFileName(_caminhoBanco);
                // The copy keeps the original file name inside the temp folder, and File.Copy with
                // overwrite true replaces any file already there under that name.
                string caminhoBackup = Path.Combine(Path.GetTempPath(), nomeArquivo);

                File.Copy(_caminhoBanco, caminhoBackup, true);

                return caminhoBackup;
            }

            string DefineCaminhoBancoTemporario(string _caminhoBanco)
            {
                if (realizaBackupDoBanco)
                    return RealizaBackupBanco(_caminhoBanco);

                // Returns the outer caminhoBanco rather than the parameter; both hold the same
                // value here because the only caller passes caminhoBanco.
                return caminhoBanco;
            }

            // Adds nine columns to X_Usuario, then seeds the Rentabilidade flag and the five Valor
            // flags from the existing Permite_Visualizar_Valor column, so each user keeps the
            // visibility they already had, and switches Bloqueio_Vendas_Antigas on for every user.
            // ADD COLUMN fails when the column already exists, so this step throws on a file that
            // already has them.
            void AtualizaTabelaX_Usuario()
            {
                string sql = @"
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

                using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                {
                    // The whole script goes out in a single Execute call on one connection.
                    connection.Execute(sql);
                }
            }

            // Adds Tabela and Categoria to X_Tipos, fills them for the existing rows, then inserts
            // row 16 and rows 19 to 42.
            void AtualizaTabelaX_Tipos()
            {
                // Existing rows get Tabela = Nome and a Categoria by ID group, so ID 9 becomes 2.
                // ID 16 is listed in the Categoria 0 update before it is inserted, and its insert
                // sets Categoria 0 itself. The VendaCampo, ProdutoCampo and ClienteCampo rows name
                // in Tabela the lookup tables AlteraTabelasComCampos creates, with Categoria 0, 2
                // and 3; Valor1 to Valor5 get Tabela NULL and Categoria 1, and all of rows 23 to
                // 42 are inserted with Habilitado 0.
                var sbSql = @"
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

                using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                {
                    connection.Execute(sbSql);
                }
            }

            // Empties PrecisaoLocalizacao and inserts four fixed rows, so afterwards IDs 1 to 4
            // are the only ones in it, whatever it held before.
            void AtualizaTabelaPrecisaoLocalizacao()
            {
                string sql = @"
                        Delete From PrecisaoLocalizacao;
                        Insert Into PrecisaoLocalizacao(ID, Nome) Values(1, 'Exata');
                        Insert Into PrecisaoLocalizacao(ID, Nome) Values(2, 'Aproximada');
                        Insert Into PrecisaoLocalizacao(ID, Nome) Values(3, 'Cidade');
                        Insert Into PrecisaoLocalizacao(ID, Nome) Values(4, 'NaoLocalizacao');
                      ";

                using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                {
                    connection.Execute(sql);
                }
            }

            // Adds five REAL columns with no default, so existing VendaProduto rows read NULL in
            // them.
            void AtualizaTabelaVendaProduto()
            {
                var sql = @"
                    ALTER TABLE VendaProduto ADD COLUMN Valor1 REAL;
                    ALTER TABLE VendaProduto ADD COLUMN Valor2 REAL;
                    ALTER TABLE VendaProduto ADD COLUMN Valor3 REAL;
                    ALTER TABLE VendaProduto ADD COLUMN Valor4 REAL;
                    ALTER TABLE VendaProduto ADD COLUMN Valor5 REAL;
                ";

                using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                {
                    connection.Execute(sql);
                }
            }

            // Rebuilds Venda, then Cliente, then Produto, each with its own five lookup tables.
            void AlteraTabelasComCampos()
            {
                AlteraTabelaVenda();
                AlteraTabelaCliente();
                AlteraTabelaProduto();
            }

            // Fixed order: lookup tables first so the new Campo columns have tables to reference,
            // then the rebuild that adds those columns, then the default row and the update that
            // need both.
            void AlteraTabelaVenda()
            {
                void CriaTabelasItensDeVenda()
                {
                    // Creates VendaCampo1 to VendaCampo5 with one connection per table; CREATE
                    // TABLE has no IF NOT EXISTS, so an existing table makes this throw.
                    for (var i = 1; i <= 5; i++)
                    {
                        var sql = @$"
                            CREATE TABLE [VendaCampo{i}](
                                [ID] INTEGER CONSTRAINT [PK_T_VendaCampo{i}] PRIMARY KEY NOT NULL UNIQUE, 
                                [Nome] VARCHAR(50) NOT NULL UNIQUE);
                            CREATE UNIQUE INDEX [Id_VendaCampo{i}]
                            ON [VendaCampo{i}]([ID]);
                        ";

                        using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                        {
                            connection.Execute(sql);
                        }
                    }
                }

                void ExecuteTabelaVenda()
                {
                    // Adds Campo1ID to Campo5ID by rebuilding Venda. Indexes are dropped first
                    // because SQLite index names are schema-wide and would clash when recreated on
                    // the new table. With legacy_alter_table on and foreign_keys off, the rename
                    // leaves references in other tables naming Venda, so they bind to the new
                    // table once it takes the name. Rows are copied with their rowid, and
                    // everything runs inside a savepoint.
                    var sql = @"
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

                    using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                    {
                        connection.Execute(sql);
                    }
                }

                // Inserts ID 1 with an empty Nome into each VendaCampo table, then points every
                // sale at it, so no sale keeps NULL Campo IDs after the rebuild. Nome is UNIQUE,
                // so each table can hold only one empty-name row.
                void InsereCamposDeTodasAsVendasNoCampo1()
                {
                    var sql = @"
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

                    using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                    {
                        connection.Execute(sql);
                    }
                }

                CriaTabelasItensDeVenda();

                ExecuteTabelaVenda();

                InsereCamposDeTodasAsVendasNoCampo1();
            }

            // Same three-step pattern as AlteraTabelaVenda, applied to Cliente and ClienteCampo1
            // to ClienteCampo5.
            void AlteraTabelaCliente()
            {
                void CriaTabelasItensDeCliente()
                {
                    for (var i = 1; i <= 5; i++)
                    {
                        var sql = @$"
                            CREATE TABLE [ClienteCampo{i}](
                                [ID] INTEGER CONSTRAINT [PK_T_ClienteCampo{i}] PRIMARY KEY NOT NULL UNIQUE, 
                                [Nome] VARCHAR(50) NOT NULL UNIQUE);
                            CREATE UNIQUE INDEX [Id_ClienteCampo{i}]
                            ON [ClienteCampo{i}]([ID]);
                        ";

                        using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                        {
                            connection.Execute(sql);
                        }
                    }
                }

                void ExecuteTabelaCliente()
                {
                    // The copy maps the old Numero column into NumeroLocalizado. The Campo IDs,
                    // GooglePlaceID, RuaLocalizada, BairroLocalizado, CepLocalizado,
                    // CidadeLocalizadaID and both date columns start NULL, and
                    // StatusUltimaTentativaID takes its default 1. Only the PK_T_Cliente index is
                    // dropped and recreated.
                    var sql = @"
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

                    using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                    {
                        connection.Execute(sql);
                    }
                }

                void InsereCamposDeTodosOsClientesNoCampo1()
                {
                    // Default empty-name row for each ClienteCampo table, assigned to every client
                    // so the new foreign key columns are filled.
                    var sql = @"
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

                    using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                    {
                        connection.Execute(sql);
                    }
                }

                CriaTabelasItensDeCliente();

                ExecuteTabelaCliente();

                InsereCamposDeTodosOsClientesNoCampo1();
            }

            // Same three-step pattern again, for Produto and ProdutoCampo1 to ProdutoCampo5.
            void AlteraTabelaProduto()
            {
                void CriaTabelasItensDeProduto()
                {
                    for (var i = 1; i <= 5; i++)
                    {
                        var sql = @$"
                            CREATE TABLE [ProdutoCampo{i}](
                                [ID] INTEGER CONSTRAINT [PK_T_ProdutoCampo{i}] PRIMARY KEY NOT NULL UNIQUE, 
                                [Nome] VARCHAR(50) NOT NULL UNIQUE);
                            CREATE UNIQUE INDEX [Id_ProdutoCampo{i}]
                            ON [ProdutoCampo{i}]([ID]);
                        ";

                        using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                        {
                            connection.Execute(sql);
                        }
                    }
                }

                void ExecuteTabelaProduto()
                {
                    // The new Produto keeps ID, Nome and the four grouping keys from the old
                    // table; the five Campo columns arrive NULL, and all five indexes are
                    // recreated under their old names.
                    var sql = @"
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

                    using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                    {
                        connection.Execute(sql);
                    }
                }

                void InsereCamposDeTodosOsProdutosNoCampo1()
                {
                    // Gives every product the ID 1 row of each ProdutoCampo table, matching what
                    // the Venda and Cliente steps do.
                    var sql = @"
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

                    using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                    {
                        connection.Execute(sql);
                    }
                }

                CriaTabelasItensDeProduto();

                ExecuteTabelaProduto();

                InsereCamposDeTodosOsProdutosNoCampo1();
            }

            void AtualizaVersaoBanco()
            {
                // Runs only after every schema step has returned; an exception in an earlier step
                // leaves ExecutaAtualizacao before this, so the file keeps its old version and
                // BancoEstaAtualizado still reports it outdated.
                var sql = $"Update [X_Versao] Set Versao = {VERSAO_ESPERADA_BANCO};";

                using (IDbConnection connection = DatabaseHelpers.GetConnection(connString))
                {
                    connection.Execute(sql);
                }
            }

            void SalvarCopiaDoBanco()
            {
                // Overwrites the original path with the finished work file; reached only in backup
                // mode, since otherwise the work file already is caminhoBanco.
                File.Copy(caminhoBancoTemporario, caminhoBanco, true);
            }

            // Order matters: the Campo tables that the new X_Tipos rows name are created first,
            // the version is written only after all schema steps, AplicaSenha runs on the finished
            // work file, and the copy back comes last, so caminhoBanco is replaced only by a file
            // that passed every step.
            void ExecutaAtualizacao()
            {
                AlteraTabelasComCampos();
                AtualizaTabelaX_Usuario();
                AtualizaTabelaX_Tipos();
                AtualizaTabelaPrecisaoLocalizacao();
                AtualizaTabelaVendaProduto();

                AtualizaVersaoBanco();

                // Receives the work file path, so in backup mode its effect reaches caminhoBanco
                // through the copy that follows.
                DatabaseHelpers.AplicaSenha(caminhoBancoTemporario, chaveLicenca);

                if (realizaBackupDoBanco)
                    SalvarCopiaDoBanco();
            }

            // Task.Run moves the synchronous chain onto a thread-pool thread; an exception from
            // any step comes back to the caller through this await.
            await Task.Run(new Action(ExecutaAtualizacao));
        }
    }
}
