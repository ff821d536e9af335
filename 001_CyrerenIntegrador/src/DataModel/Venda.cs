/*
 * Stores sales in the Venda table with hand-written SQL, separately from Entidade. There is no
 * SalvoNoBanco flag, so Save chooses between INSERT and UPDATE by whether ID is null. Reads list
 * the columns explicitly and return objects mapped by Dapper. The batch path writes a whole
 * sequence through ExecuteTransactionAsync. A sale is identified by its filial, client and Nota,
 * and these three values drive equality and hashing.
 */
using Dapper;
using Cyreren.Integrador.Helpers;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Threading.Tasks;

namespace Cyreren.Integrador.DataModel {
    public class Venda : IEquatable<Venda> {
        /// <summary>
        /// Stays null until Save inserts the row, or until the object is read back or built with an
        /// ID.
        /// </summary>
        public int? ID { get; set; }
        public int FilialID { get; set; }
        public int ClienteID { get; set; }
        public string Nota { get; set; }
        public int RegiaoID { get; set; }
        public int GerenteID { get; set; }
        public int RepresentanteID { get; set; }
        public int CanalID { get; set; }
        public int SegmentoID { get; set; }
        public int CoringaID { get; set; }
        public DateTime Emissao { get; set; }
        public int Campo1ID { get; set; }
        public int Campo2ID { get; set; }
        public int Campo3ID { get; set; }
        public int Campo4ID { get; set; }
        public int Campo5ID { get; set; }
        public Venda() { }
        public Venda(int filialID, int regiaoID, int gerenteID, int representanteID,
            int canalID, int segmentoID, int clienteID, int coringaID, DateTime emissao,
            string nota, int campo1ID, int campo2ID, int campo3ID, int campo4ID, int campo5ID) {
            FilialID = filialID;
            RegiaoID = regiaoID;
            GerenteID = gerenteID;
            RepresentanteID = representanteID;
            CanalID = canalID;
            SegmentoID = segmentoID;
            ClienteID = clienteID;
            CoringaID = coringaID;
            Emissao = emissao;
            Nota = nota;
            Campo1ID = campo1ID;
            Campo2ID = campo2ID;
            Campo3ID = campo3ID;
            Campo4ID = campo4ID;
            Campo5ID = campo5ID;
        }

        /// <summary>
        /// Use this constructor for a sale already in the table, since a set ID sends Save to
        /// Update.
        /// </summary>
        public Venda(int id, int filialID, int regiaoID, int gerenteID, int representanteID,
            int canalID, int segmentoID, int clienteID, int coringaID, DateTime emissao,
            string nota, int campo1ID, int campo2ID, int campo3ID, int campo4ID, int campo5ID) {
            ID = id;
            FilialID = filialID;
            RegiaoID = regiaoID;
            GerenteID = gerenteID;
            RepresentanteID = representanteID;
            CanalID = canalID;
            SegmentoID = segmentoID;
            ClienteID = clienteID;
            CoringaID = coringaID;
            Emissao = emissao;
            Nota = nota;
            Campo1ID = campo1ID;
            Campo2ID = campo2ID;
            Campo3ID = campo3ID;
            Campo4ID = campo4ID;
            Campo5ID = campo5ID;
        }

        /// <summary>
        /// Dapper buffers the result by default, so the list is still usable after the connection
        /// is disposed.
        /// </summary>
        public static IEnumerable<Venda> GetAll(string stringConnection) {
            string selectSql = $@"Select ID, FilialID, RegiaoID, GerenteID, RepresentanteID,
                    CanalID, SegmentoID, ClienteID, CoringaID, Emissao, Nota,
                    Campo1ID, Campo2ID, Campo3ID, Campo4ID, Campo5ID
                    From Venda";
            using var connection = new SQLiteConnection(stringConnection);
            return connection.Query<Venda>(selectSql);
        }
        public static Venda Get(int ID, string stringConnection) {
            string selectSql = $@"Select ID, FilialID, RegiaoID, GerenteID, RepresentanteID,
                    CanalID, SegmentoID, ClienteID, CoringaID, Emissao, Nota,
                    Campo1ID, Campo2ID, Campo3ID, Campo4ID, Campo5ID
                    From Venda
                    Where ID = @ID";
            using var connection = new SQLiteConnection(stringConnection);
            // Returns null when no row has that ID.
            return connection.QueryFirstOrDefault<Venda>(selectSql, new { ID });
        }

        public void Save(string stringConnection) {
            // A non-null ID always means UPDATE, even if no row has that ID. In that case the
            // statement changes nothing and raises no error.
            if (ID == null)
                Insert();
            else
                Update();

            // ID is left out of the column list so the table assigns it. The value of
            // last_insert_rowid, read on the same connection, becomes this object's ID, so a
            // second Save takes the Update path.
            void Insert() {
                string insertSql = $@"Insert Into Venda(FilialID, RegiaoID, GerenteID, RepresentanteID,
                            CanalID, SegmentoID, ClienteID, CoringaID, Emissao, Nota,
                            Campo1ID, Campo2ID, Campo3ID, Campo4ID, Campo5ID)
                            Values(@FilialID, @RegiaoID, @GerenteID, @RepresentanteID,
                            @CanalID, @SegmentoID, @ClienteID, @CoringaID, @Emissao, @Nota,
                            @Campo1ID, @Campo2ID, @Campo3ID, @Campo4ID, @Campo5ID);
                            Select last_insert_rowid();";
                using var connection = new SQLiteConnection(stringConnection);
                ID = connection.ExecuteScalar<int>(insertSql, this);
            }

            // Overwrites every column of the row whose ID matches, using this object's current
            // properties.
            void Update() {
                string updateSql = $@"Update Venda
                            Set FilialID = @FilialID,
                            RegiaoID = @RegiaoID,
                            GerenteID = @GerenteID,
                            RepresentanteID = @RepresentanteID,
                            CanalID = @CanalID,
                            SegmentoID = @SegmentoID,
                            ClienteID = @ClienteID,
                            CoringaID = @CoringaID,
                            Emissao = @Emissao,
                            Nota = @Nota,
                            Campo1ID = @Campo1ID,
                            Campo2ID = @Campo2ID,
                            Campo3ID = @Campo3ID,
                            Campo4ID = @Campo4ID,
                            Campo5ID = @Campo5ID
                            Where ID = @ID";
                using var connection = new SQLiteConnection(stringConnection);
                connection.Execute(updateSql, this);
            }
        }

        /// <summary>
        /// ID is neither bound nor read back, so each object's ID is ignored. OR REPLACE replaces a
        /// row only when the insert breaks a UNIQUE or PRIMARY KEY constraint the table defines;
        /// otherwise each item adds a new row.
        /// </summary>
        public static async Task SaveAllAsync(IEnumerable<Venda> Vendas, string stringConnection) {
            string insertSql = $@"Insert Or Replace Into Venda(FilialID, RegiaoID, GerenteID, RepresentanteID,
                            CanalID, SegmentoID, ClienteID, CoringaID, Emissao, Nota,
                            Campo1ID, Campo2ID, Campo3ID, Campo4ID, Campo5ID)
                            Values(@FilialID, @RegiaoID, @GerenteID, @RepresentanteID,
                            @CanalID, @SegmentoID, @ClienteID, @CoringaID, @Emissao, @Nota,
                            @Campo1ID, @Campo2ID, @Campo3ID, @Campo4ID, @Campo5ID
                            );";
            using var connection = new SQLiteConnection(stringConnection);
            await connection.ExecuteTransactionAsync(insertSql, Vendas);
        }

        /// <summary>
        /// Deletes every sale, with no filter.
        /// </summary>
        public static void DeleteAll(string stringConnection) {
            string deleteSql = $@"Delete From Venda";
            using var connection = new SQLiteConnection(stringConnection);
            connection.Execute(deleteSql);
        }

        /// <summary>
        /// FilialID, ClienteID and Nota together act as the key, and ID, Emissao and the other
        /// fields are ignored. So a loaded sale equals a freshly built one with the same three
        /// values.
        /// </summary>
        public bool Equals(Venda other) {
            return FilialID == other.FilialID && ClienteID == other.ClienteID && Nota == other.Nota;
        }

        /// <summary>
        /// Mixes the same three fields that Equals compares, so equal sales hash alike.
        /// EqualityComparer&lt;string&gt;.Default hashes a null Nota without throwing.
        /// </summary>
        public override int GetHashCode() {
            int hashCode = -2042935156;
            hashCode = hashCode * -1521134295 + FilialID.GetHashCode();
            hashCode = hashCode * -1521134295 + ClienteID.GetHashCode();
            hashCode = hashCode * -1521134295 + EqualityComparer<string>.Default.GetHashCode(Nota);
            return hashCode;
        }
    }
}
