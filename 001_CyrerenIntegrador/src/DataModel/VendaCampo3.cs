/*
 * Maps the VendaCampo3 table for Entidade, with fields ID and Nome, Nome as the unique field, and
 * instances compared by Nome alone.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class VendaCampo3 : Entidade<VendaCampo3>, IEquatable<VendaCampo3> {
        protected override string NomeTabela { get => "VendaCampo3"; }
        protected override string[] NomeCampos { get => new[] { "ID", "Nome" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        public VendaCampo3() { }
        public VendaCampo3(string nome) {
            ID = null;
            Nome = nome;
        }

        public VendaCampo3(int id, string nome) {
            ID = id;
            Nome = nome;
        }

        /// <summary>
        /// ID plays no part, so VendaCampo3(3, "A") equals VendaCampo3(7, "A"); GetHashCode also
        /// hashes only Nome, so hash-based collections keep one entry per name.
        /// </summary>
        public bool Equals(VendaCampo3 other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }

    }
}
