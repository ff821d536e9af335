/*
 * Maps the Canal table for Entidade, with fields ID and Nome, Nome as the unique field, and
 * equality decided by Nome alone.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class Canal : Entidade<Canal>, IEquatable<Canal> {
        protected override string NomeTabela { get => "Canal"; }
        protected override string[] NomeCampos { get => new[] { "ID", "Nome" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        public Canal() { }
        public Canal(string nome) {
            ID = null;
            Nome = nome;
        }

        public Canal(int id, string nome) {
            ID = id;
            Nome = nome;
        }

        /// <summary>
        /// ID plays no part, so Canal(3, "A") equals Canal(7, "A"); GetHashCode hashes Nome too, so
        /// hash sets keep one instance per name.
        /// </summary>
        public bool Equals(Canal other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }

    }
}
