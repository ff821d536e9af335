/*
 * Gives entity tables generic SQLite persistence through Dapper. A subclass names its table, its
 * columns and the columns that identify a row, and the base builds each statement from those
 * names. Queries mark what they return with SalvoNoBanco, and Save reads that flag to choose
 * between UPDATE by ID and INSERT. SaveAllAsync instead matches existing rows by the identifying
 * columns. Every call opens its own connection from the string passed in.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Cyreren.Integrador.Helpers;

namespace Cyreren.Integrador.DataModel {
    /// <summary>
    /// The self-referencing constraint lets these methods return the concrete type and set its
    /// protected flag. They are instance methods because they read the abstract metadata, so even a
    /// blank instance can call them.
    /// </summary>
    public abstract class Entidade<T> where T : Entidade<T> {
        public bool SalvoNoBanco { get; protected set; }
        public int? ID { get; set; }
        public string Nome { get; set; }

        protected abstract string NomeTabela { get; }
        protected abstract string[] NomeCampos { get; }
        protected abstract string[] NomeCamposUnicos { get; }

        public async Task SaveAllAsync(IEnumerable<T> entidades, string stringConnection) {
            string campos = string.Join(",", NomeCampos),
                valores = string.Join(",", NomeCampos.Where(x => x != "ID").Select(x => "@" + x)),
                keyFields = string.Join(" AND ", NomeCamposUnicos.Select(x => x + " = @" + x));
            // With Estado's columns this reads values ((Select ID from Estado Where Nome = @Nome),
            // @Nome). A known name yields its row's ID and that row is replaced, while a new name
            // yields NULL. The subselect fills the ID column, so ID must come first in NomeCampos.
            string insertSql = $@"
                Insert Or Replace Into {NomeTabela} ({campos})
                values (
                    (Select ID from {NomeTabela} Where {keyFields}),
                   {valores}
                );";

            using var connection = new SQLiteConnection(stringConnection);
            // IDs assigned by the database are not read back, and SalvoNoBanco on the objects
            // stays as it was.
            await connection.ExecuteTransactionAsync(insertSql, entidades);
        }

        public void DeleteAll(string stringConnection) {
            string deleteSql = $@"Delete From {NomeTabela}";
            using var connection = new SQLiteConnection(stringConnection);
            connection.Execute(deleteSql);
        }

        public IEnumerable<T> GetAll(string stringConnection) {
            string selectSql = $@"Select * From {NomeTabela}";
            using var connection = new SQLiteConnection(stringConnection);
            // Dapper buffers rows by default, so they outlive the disposed connection. The flag is
            // set as each item is enumerated, not when GetAll returns.
            return connection.Query<T>(selectSql).Select(entidade => {
                entidade.SalvoNoBanco = true;
                return entidade;
            });
        }

        public T Get(int ID, string stringConnection) {
            string selectSql = $@"Select * From {NomeTabela} Where ID = @ID Limit 1";
            using var connection = new SQLiteConnection(stringConnection);
            T entidade = connection.QueryFirstOrDefault<T>(selectSql, new { ID });
            if (entidade != null)
                entidade.SalvoNoBanco = true;
            return entidade;
        }

        /// <summary>
        /// Like Get by ID, this sets SalvoNoBanco on the result, so a later Save on it
        /// updates rather than inserts.
        /// </summary>
        public T Get(string nome, string stringConnection) {
            string selectSql = $@"Select * From {NomeTabela} Where Nome = @Nome Limit 1";
            using var connection = new SQLiteConnection(stringConnection);
            T entidade = connection.QueryFirstOrDefault<T>(selectSql, new { Nome = nome });
            if (entidade != null)
                entidade.SalvoNoBanco = true;
            return entidade;
        }

        public void Save(string stringConnection) {
            if (string.IsNullOrWhiteSpace(Nome))
                throw new ArgumentException("Nome obrigatório para salvar", nameof(Nome));

            string campos = string.Join(",", NomeCampos),
                valores = string.Join(",", NomeCampos.Select(x => "@" + x)),
                insertSql = $@"Insert Into {NomeTabela}({campos}) Values({valores});",
                updateCampos = string.Join(", ", NomeCampos.Where(x => x != "ID").Select(x => x + " = @" + x)),
                updateSql = $@"
                    Update {NomeTabela}
                    Set {updateCampos}
                    Where ID = @ID";


            // SalvoNoBanco is true only after GetAll, either Get or a successful Save; objects
            // built with a constructor start false and go to the insert branch.
            if (SalvoNoBanco) {
                // atualiza
                if (ID == null)
                    throw new ArgumentException($"ID de {NomeTabela} obrigatório para salvar", nameof(ID));

                using var connection = new SQLiteConnection(stringConnection);
                connection.Execute(updateSql, this);
            } else {
                // insere
                if (ID == null) {
                    // Here @ID binds as NULL, and last_insert_rowid on the same connection returns
                    // the new key, say 7. A second Save then updates Where ID = 7.
                    string insertLastID = $@"Insert Into {NomeTabela}({campos}) Values({valores});
                            Select last_insert_rowid();";
                    using var connection = new SQLiteConnection(stringConnection);
                    ID = connection.ExecuteScalar<int>(insertLastID, this);
                } else {
                    using var connection = new SQLiteConnection(stringConnection);
                    connection.Execute(insertSql, this);
                }
            }

            SalvoNoBanco = true;
        }
    }
}
