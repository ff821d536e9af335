/*
 * Maps a city row, identified by its name plus state ID, onto the base Entidade and supplies the
 * table name, column list and unique-column list through overrides. Equality and hashing use the
 * same two fields. Get looks a city up by those fields in SQLite through Dapper and flags a row it
 * finds as already stored.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using Dapper;

namespace Cyreren.Integrador.DataModel
{
    public class Cidade : Entidade<Cidade>, IEquatable<Cidade>
    {
        protected override string NomeTabela { get { return "Cidade"; } }
        protected override string[] NomeCampos { get { return new string[] { "ID", "Nome", "EstadoID" }; } }
        protected override string[] NomeCamposUnicos { get { return new string[] { "Nome", "EstadoID" }; } }

        public int EstadoID { get; set; }

        public Cidade() { }
        public Cidade(string nome, int estadoID)
        {
            ID = null;
            Nome = nome;
            EstadoID = estadoID;
        }
        public Cidade(int id, string nome, int estadoID) 
        {
            ID = id;
            Nome = nome;
            EstadoID = estadoID;
        }

        /// <summary>
        /// Ignores ID, so a city built in memory equals its stored row when name and state match;
        /// other must not be null.
        /// </summary>
        public bool Equals(Cidade other)
        {
            return this.Nome == other.Nome
                && this.EstadoID == other.EstadoID;
        }

        public override int GetHashCode()
        {
            var hashCode = 329637674;
            hashCode = hashCode * -1521134295 + EqualityComparer<string>.Default.GetHashCode(Nome);
            hashCode = hashCode * -1521134295 + EstadoID.GetHashCode();
            return hashCode;
        }

        public Cidade Get(string nomeCidade, int estadoID, string stringConnection)
        {
            string query = @"Select * From Cidade Where Nome = @nomeCidade AND EstadoID = @estadoID Limit 1";
            using (SQLiteConnection connection = new SQLiteConnection(stringConnection))
            {
                // Null when no row matches; otherwise the row is marked as already persisted.
                Cidade cidade = connection.QueryFirstOrDefault<Cidade>(query, new { nomeCidade, estadoID });
                if (cidade != null)
                    cidade.SalvoNoBanco = true;
                return cidade;
            }
        }
    }
}
