/*
 * Maps Produto rows onto Entidade. Besides ID and Nome, a product carries the IDs of its grupo,
 * linha, marca and subgrupo and of five further fields, all bound by name in the generated SQL.
 * Nome alone identifies a row in SaveAllAsync and decides equality and hashing.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class Produto : Entidade<Produto>, IEquatable<Produto> {
        protected override string NomeTabela { get => "Produto"; }
        /// <summary>
        /// ID must stay first, since SaveAllAsync fills that position from a subselect. Each name
        /// must also match a property below.
        /// </summary>
        protected override string[] NomeCampos { get => new[] { "ID", "Nome", "GrupoID", "LinhaID", "MarcaID", "SubgrupoID", "Campo1ID", "Campo2ID", "Campo3ID", "Campo4ID", "Campo5ID" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        /// <summary>
        /// These are plain ints, so an unset one is saved as 0 rather than NULL.
        /// </summary>
        public int GrupoID { get; set; }
        public int LinhaID { get; set; }
        public int MarcaID { get; set; }
        public int SubgrupoID { get; set; }
        public int Campo1ID { get; set; }
        public int Campo2ID { get; set; }
        public int Campo3ID { get; set; }
        public int Campo4ID { get; set; }
        public int Campo5ID { get; set; }

        public Produto() { }
        /// <summary>
        /// ID is left null, so Save inserts the row and reads back the generated key.
        /// </summary>
        public Produto(string nome, int grupoID, int linhaID, int marcaID, int subgrupoID, int campo1ID, int campo2ID, int campo3ID, int campo4ID, int campo5ID) {
            Nome = nome;
            GrupoID = grupoID;
            LinhaID = linhaID;
            MarcaID = marcaID;
            SubgrupoID = subgrupoID;
            Campo1ID = campo1ID;
            Campo2ID = campo2ID;
            Campo3ID = campo3ID;
            Campo4ID = campo4ID;
            Campo5ID = campo5ID;
        }
        public Produto(int id, string nome, int grupoID, int linhaID, int marcaID, int subgrupoID, int campo1ID, int campo2ID, int campo3ID, int campo4ID, int campo5ID) {
            ID = id;
            Nome = nome;
            GrupoID = grupoID;
            LinhaID = linhaID;
            MarcaID = marcaID;
            SubgrupoID = subgrupoID;
            Campo1ID = campo1ID;
            Campo2ID = campo2ID;
            Campo3ID = campo3ID;
            Campo4ID = campo4ID;
            Campo5ID = campo5ID;
        }
        public bool Equals(Produto other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }
    }
}
