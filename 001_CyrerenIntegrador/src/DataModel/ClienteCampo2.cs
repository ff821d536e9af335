/*
 * Maps the ClienteCampo2 table for Entidade, with fields ID and Nome, Nome as the unique field,
 * and instances compared by Nome alone.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class ClienteCampo2 : Entidade<ClienteCampo2>, IEquatable<ClienteCampo2> {
        protected override string NomeTabela { get => "ClienteCampo2"; }
        protected override string[] NomeCampos { get => new[] { "ID", "Nome" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        public ClienteCampo2() { }
        public ClienteCampo2(string nome) {
            ID = null;
            Nome = nome;
        }

        public ClienteCampo2(int id, string nome) {
            ID = id;
            Nome = nome;
        }

        /// <summary>
        /// ID plays no part, so ClienteCampo2(3, "A") equals ClienteCampo2(7, "A"); GetHashCode
        /// also hashes only Nome, so hash-based collections keep one entry per name.
        /// </summary>
        public bool Equals(ClienteCampo2 other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }

    }
}
