/*
 * Maps the ProdutoCampo2 table for Entidade, with fields ID and Nome, Nome as the unique field,
 * and instances compared by Nome alone.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class ProdutoCampo2 : Entidade<ProdutoCampo2>, IEquatable<ProdutoCampo2> {
        protected override string NomeTabela { get => "ProdutoCampo2"; }
        protected override string[] NomeCampos { get => new[] { "ID", "Nome" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        public ProdutoCampo2() { }
        public ProdutoCampo2(string nome) {
            ID = null;
            Nome = nome;
        }

        public ProdutoCampo2(int id, string nome) {
            ID = id;
            Nome = nome;
        }

        /// <summary>
        /// ID plays no part, so ProdutoCampo2(3, "A") equals ProdutoCampo2(7, "A"); GetHashCode
        /// also hashes only Nome, so hash-based collections keep one entry per name.
        /// </summary>
        public bool Equals(ProdutoCampo2 other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }

    }
}
