/*
 * Subgrupo rows of ID and Nome go through Entidade's generic SQL, with SaveAllAsync matching rows
 * by Nome. Equality and hashing depend on Nome alone. An instance built from just a name has a
 * null ID, so Save inserts it and keeps the key.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class Subgrupo : Entidade<Subgrupo>, IEquatable<Subgrupo> {
        protected override string NomeTabela { get => "Subgrupo"; }
        protected override string[] NomeCampos { get => new[] { "ID", "Nome" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        public Subgrupo() { }
        public Subgrupo(string nome) {
            ID = null;
            Nome = nome;
        }

        public Subgrupo(int id, string nome) {
            ID = id;
            Nome = nome;
        }
        public bool Equals(Subgrupo other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }
    }
}
