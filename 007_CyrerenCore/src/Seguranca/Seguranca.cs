/*
 * Reads and writes the security switch and administrator password kept in the X_Seguranca table of
 * a SQLite database. The string constructor loads the first row when the object is created. Salvar
 * replaces the table's contents with the current property values, using the same connection
 * string.
 */
using System.Data.SQLite;
using Dapper;

namespace Cyreren.Core.Seguranca
{
    public class Seguranca
    {
        private string _stringConexao;

        public bool SegurancaHabilitada { get; set; }
        public string SenhaAdministrador { get; set; } = "";

        /// <summary>
        /// Dapper materializes query rows through this constructor, because the other constructor
        /// needs a connection string.
        /// </summary>
        public Seguranca()
        {

        }

        public Seguranca(string stringConexao)
        {
            _stringConexao = stringConexao;
            var cSql = "Select Seguranca_Habilitada 'SegurancaHabilitada', Senha_Admin 'SenhaAdministrador' From X_Seguranca;";

            using (var conn = new SQLiteConnection(_stringConexao))
            {
                var seg = conn.QueryFirstOrDefault<Seguranca>(cSql);
                // When X_Seguranca has no rows the defaults stay in place: security off and an
                // empty password.
                if (seg != null)
                {
                    SegurancaHabilitada = seg.SegurancaHabilitada;
                    SenhaAdministrador = seg.SenhaAdministrador;
                }
            }
        }

        public void Salvar()
        {
            string cSql = "", sSegH;
            sSegH = (SegurancaHabilitada == true) ? "1" : "0";
            // Deleting before inserting keeps the table at one row; the flag goes in as a literal
            // 1 or 0, while the password is passed as a parameter.
            cSql = @"Delete From X_Seguranca;
                        Insert Into X_Seguranca(Seguranca_Habilitada, Senha_Admin)
                        Values(" + sSegH + ", @SenhaAdministrador);";
            using (var conn = new SQLiteConnection(_stringConexao))
            {
                conn.Execute(cSql, new { SenhaAdministrador });
            }
        }
    }
}
