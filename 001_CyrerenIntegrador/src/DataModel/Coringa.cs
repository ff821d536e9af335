/*
 * Maps the Coringa table for Entidade, with fields ID and Nome, Nome as the unique field, and
 * equality decided by Nome alone.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class Coringa : Entidade<Coringa>, IEquatable<Coringa> {
        protected override string NomeTabela { get => "Coringa"; }
        protected override string[] NomeCampos { get => new[] { "ID", "Nome" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        public Coringa() { }
        public Coringa(string nome) {
            ID = null;
            Nome = nome;
        }

        public Coringa(int id, string nome) {
            ID = id;
            Nome = nome;
        }

        /// <summary>
        /// ID plays no part, so Coringa(3, "A") equals Coringa(7, "A"); GetHashCode hashes Nome
        /// too, so hash sets keep one instance per name.
        /// </summary>
        public bool Equals(Coringa other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }

    }
}
