/*
 * Maps the ProdutoCampo1 table for Entidade, with fields ID and Nome, Nome as the unique field,
 * and instances compared by Nome alone.
 */
using System;

namespace Cyreren.Integrador.DataModel {
    public class ProdutoCampo1 : Entidade<ProdutoCampo1>, IEquatable<ProdutoCampo1> {
        protected override string NomeTabela { get => "ProdutoCampo1"; }
        protected override string[] NomeCampos { get => new[] { "ID", "Nome" }; }
        protected override string[] NomeCamposUnicos { get => new[] { "Nome" }; }

        public ProdutoCampo1() { }
        public ProdutoCampo1(string nome) {
            ID = null;
            Nome = nome;
        }

        public ProdutoCampo1(int id, string nome) {
            ID = id;
            Nome = nome;
        }

        /// <summary>
        /// ID plays no part, so ProdutoCampo1(3, "A") equals ProdutoCampo1(7, "A"); GetHashCode
        /// also hashes only Nome, so hash-based collections keep one entry per name.
        /// </summary>
        public bool Equals(ProdutoCampo1 other) {
            return Nome == other.Nome;
        }


        public override int GetHashCode() {
            return Nome.GetHashCode();
        }

    }
}
