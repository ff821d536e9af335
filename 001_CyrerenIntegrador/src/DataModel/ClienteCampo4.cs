/*
 * Maps the ClienteCampo4 table for Entidade, with fields ID and Nome, Nome as the unique field,
 * and instances compared by Nome alone.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class ClienteCampo4 : Entidade<ClienteCampo4>, IEquatable<ClienteCampo4> {
        protected override string NomeTabela { get => "ClienteCampo4"; }
        protected override string[] NomeCampos { get => new[] { "ID", "Nome" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        public ClienteCampo4() { }
        public ClienteCampo4(string nome) {
            ID = null;
            Nome = nome;
        }

        public ClienteCampo4(int id, string nome) {
            ID = id;
            Nome = nome;
        }

        /// <summary>
        /// ID plays no part, so ClienteCampo4(3, "A") equals ClienteCampo4(7, "A"); GetHashCode
        /// also hashes only Nome, so hash-based collections keep one entry per name.
        /// </summary>
        public bool Equals(ClienteCampo4 other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }

    }
}
