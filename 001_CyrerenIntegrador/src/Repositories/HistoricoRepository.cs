/*
 * Keeps the history of imports and deletions in a local SQLite file through Dapper. Each public
 * call opens its own connection with AbreConexao, which creates the folder and both tables when
 * they are missing, and disposes it when done. Incluir writes one Historico row and its
 * HistoricoErroLinha rows in a single transaction and links them by the new row's ID. GetAll and
 * GetErros read the rows back.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using Cyreren.Core.Helpers;
using Dapper;

namespace Cyreren.Integrador.Repositories
{
    /// <summary>
    /// One operation (import or deletion) recorded in the history.
    /// </summary>
    public class RegistroHistorico
    {
        /// <summary>
        /// Stays 0 until Incluir sets it from last_insert_rowid().
        /// </summary>
        public int ID { get; set; }
        public string Banco { get; set; }
        public string CaminhoCompleto { get; set; }
        public string Operacao { get; set; }
        public string CaminhoArquivo { get; set; }
        public bool Automatico { get; set; }
        public bool Sucesso { get; set; }
        public DateTime Data { get; set; }
        public string MensagemErroGenerico { get; set; }

        public RegistroHistorico() { }

        public RegistroHistorico(string banco, string caminhoCompleto, string operacao, string caminhoArquivo, bool automatico, bool sucesso, DateTime data, string mensagemErroGenerico)
        {
            Banco = banco;
            CaminhoCompleto = caminhoCompleto;
            Operacao = operacao;
            CaminhoArquivo = caminhoArquivo;
            Automatico = automatico;
            Sucesso = sucesso;
            Data = data;
            MensagemErroGenerico = mensagemErroGenerico;
        }
    }

    /// <summary>
    /// A rejected source row of a failed import.
    /// </summary>
    public class ErroLinha
    {
        public int Linha { get; set; }
        public string Descricao { get; set; }
        public string Conteudo { get; set; }

        public ErroLinha() { }

        public ErroLinha(int linha, string descricao, string conteudo)
        {
            Linha = linha;
            Descricao = descricao;
            Conteudo = conteudo;
        }
    }

    /// <summary>
    /// The history lives in historico.db in the Integrador folder; the file and its tables are
    /// created on first use.
    /// </summary>
    public static class HistoricoRepository
    {
        private static string CaminhoBanco => Path.Combine(PastasPadrao.GetPastaIntegrador(), "historico.db");

        /// <summary>
        /// Records an operation without row errors; it goes through the two-argument overload with
        /// an empty list, so only the Historico row is inserted.
        /// </summary>
        public static int Incluir(RegistroHistorico registro)
        {
            return Incluir(registro, new List<ErroLinha>());
        }

        /// <summary>
        /// Writes the record and its row errors in one transaction and returns the record's ID.
        /// </summary>
        public static int Incluir(RegistroHistorico registro, List<ErroLinha> erros)
        {
            using (var conexao = AbreConexao())
            {
                using (var transacao = conexao.BeginTransaction())
                {
                    // The INSERT and SELECT last_insert_rowid() run as one batch on the same
                    // connection, so the ID read belongs to this insert. Dapper binds each @
                    // parameter to the record property of the same name.
                    registro.ID = conexao.ExecuteScalar<int>(@"
                        INSERT INTO Historico(Banco, CaminhoCompleto, Operacao, CaminhoArquivo, Automatico, Sucesso, Data, MensagemErroGenerico)
                        VALUES(@Banco, @CaminhoCompleto, @Operacao, @CaminhoArquivo, @Automatico, @Sucesso, @Data, @MensagemErroGenerico);
                        SELECT last_insert_rowid();", registro, transacao);

                    // Each error is its own statement inside the same transaction. If any insert
                    // throws, Commit is never reached and disposing the transaction rolls back the
                    // Historico row as well.
                    foreach (var erro in erros)
                    {
                        conexao.Execute(@"INSERT INTO HistoricoErroLinha(HistoricoID, Linha, Descricao, Conteudo) VALUES(@HistoricoID, @Linha, @Descricao, @Conteudo);",
                            new { HistoricoID = registro.ID, erro.Linha, erro.Descricao, erro.Conteudo }, transacao);
                    }

                    transacao.Commit();
                }
                // The ID is returned and is also left on the record that was passed in.
                return registro.ID;
            }
        }

        /// <summary>
        /// Returns every record with no filter and no ORDER BY.
        /// </summary>
        public static List<RegistroHistorico> GetAll()
        {
            using (var conexao = AbreConexao())
                return conexao.Query<RegistroHistorico>("SELECT * FROM Historico").ToList();
        }

        /// <summary>
        /// ORDER BY ID returns the errors in insertion order, which is the order of the list given
        /// to Incluir.
        /// </summary>
        public static List<ErroLinha> GetErros(int idHistorico)
        {
            using (var conexao = AbreConexao())
                return conexao.Query<ErroLinha>("SELECT Linha, Descricao, Conteudo FROM HistoricoErroLinha WHERE HistoricoID = @idHistorico ORDER BY ID", new { idHistorico }).ToList();
        }

        /// <summary>
        /// Opens historico.db, creating the folder, the file and its tables on first use.
        /// </summary>
        private static SQLiteConnection AbreConexao()
        {
            // Does nothing when the folder exists. It is needed because SQLite creates a missing
            // file on Open but not a missing folder.
            Directory.CreateDirectory(PastasPadrao.GetPastaIntegrador());
            var conexao = new SQLiteConnection($"Data Source={CaminhoBanco};Version=3;");
            conexao.Open();
            // Runs on every open, and IF NOT EXISTS makes it a no-op once the tables exist.
            // HistoricoID has no foreign key, so the link between the tables rests only on Incluir
            // using the inserted ID.
            conexao.Execute(@"
                CREATE TABLE IF NOT EXISTS [Historico](
                  [ID] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                  [Banco] VARCHAR(255), [CaminhoCompleto] VARCHAR(1000), [Operacao] VARCHAR(100),
                  [CaminhoArquivo] VARCHAR(1000), [Automatico] BOOLEAN, [Sucesso] BOOLEAN,
                  [Data] DATETIME, [MensagemErroGenerico] VARCHAR(1000));
                CREATE TABLE IF NOT EXISTS [HistoricoErroLinha](
                  [ID] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                  [HistoricoID] INTEGER NOT NULL,
                  [Linha] INTEGER, [Descricao] VARCHAR(255), [Conteudo] VARCHAR(1000));");
            // The connection is returned open, and each caller disposes it with using.
            return conexao;
        }
    }
}
