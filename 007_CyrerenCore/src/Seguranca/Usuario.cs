/*
 * Represents a user with permission flags and turns stored permission rows into Filtro objects
 * through SQLite and Dapper. The instance constructors only set properties. The database work
 * lives in two static iterator methods with the same steps: load the column types, query
 * permission rows, map each row's value to an id, and yield a Filtro unless that id is 0.
 * CarregaFiltrosPadrao calls the per-user overload and needs ID to hold a value first.
 */
using Dapper;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using Cyreren.Core.Model;

namespace Cyreren.Core.Seguranca
{
    public class Usuario
    {
        public string StringConexao { get; private set; }

        public int? ID { get; private set; }

        public string Nome { get; set; }

        public string Login { get; set; }

        public string Senha { get; set; }

        public string Cargo { get; set; }

        public string Email { get; set; }

        public bool Administrador { get; set; }

        public Model.eUsuarioClientePerfil Perfil { get; set; }

        /// <summary>
        /// All eight permission flags start true, so a user built by the first two constructors
        /// grants everything until they are changed; the UsuarioCliente constructor overwrites each
        /// one.
        /// </summary>
        public bool PermiteExportar { get; set; } = true;

        public bool PermiteVisualizarValor { get; set; } = true;

        public bool PermiteVisualizarRentabilidade { get; set; } = true;

        public bool PermiteVisualizarValor1 { get; set; } = true;

        public bool PermiteVisualizarValor2 { get; set; } = true;

        public bool PermiteVisualizarValor3 { get; set; } = true;

        public bool PermiteVisualizarValor4 { get; set; } = true;

        public bool PermiteVisualizarValor5 { get; set; } = true;

        /// <summary>
        /// Starts empty rather than null; CarregaFiltrosPadrao replaces the whole list.
        /// </summary>
        public List<Filtro> FiltrosPadrao { get; set; } = new List<Filtro>();

        public Usuario()
        {
        }

        public Usuario(string stringConexao)
        {
            StringConexao = stringConexao;
        }

        /// <summary>
        /// Copies fields from the API object, mapping each Acessa flag to the matching Permite
        /// flag; ID is not assigned and stays null.
        /// </summary>
        public Usuario(Cyreren.Core.API.UsuarioCliente usuarioCliente, string stringConexao)
        {
            StringConexao = stringConexao;

            Nome = usuarioCliente.Nome;
            Login = usuarioCliente.Login;
            Senha = usuarioCliente.Senha;
            Cargo = usuarioCliente.Cargo;
            Email = usuarioCliente.Email;
            PermiteExportar = usuarioCliente.PermiteExportar;
            PermiteVisualizarValor = usuarioCliente.AcessaValor;
            PermiteVisualizarRentabilidade = usuarioCliente.AcessaRentabilidade;
            PermiteVisualizarValor1 = usuarioCliente.AcessaValorAdicional1;
            PermiteVisualizarValor2 = usuarioCliente.AcessaValorAdicional2;
            PermiteVisualizarValor3 = usuarioCliente.AcessaValorAdicional3;
            PermiteVisualizarValor4 = usuarioCliente.AcessaValorAdicional4;
            PermiteVisualizarValor5 = usuarioCliente.AcessaValorAdicional5;
            Perfil = usuarioCliente.Perfil;
            Administrador = usuarioCliente.Administrador;
        }

        private void CarregaFiltrosPadrao()
        {
            // Throws InvalidOperationException when ID is null; ToList runs the deferred query at
            // once, so the connection is disposed before this returns.
            FiltrosPadrao = GetFiltrosPadrao(this.ID.Value, StringConexao).ToList();
        }

        public static IEnumerable<Filtro> GetFiltrosPadrao(string stringConexao)
        {
            // Because the method is an iterator, nothing here, including this lookup, runs until
            // enumeration starts; ToList loads the types once and reuses them for every row.
            var tipos = Model.Tipo.RetornaTipos(stringConexao, false).ToList();

            using (var conexao = new SQLiteConnection(stringConexao))
            {
                // The join returns the permission rows of every user present in X_Usuario rather
                // than of one user, so equal Tipo and Valor pairs can repeat.
                var sql = @"Select A.Id_Tipo 'Tipo', A.Valor
                            From X_Usuario_Permissao A
                            Inner Join X_Usuario B ON A.Id_Usuario = B.Id_Usuario";

                var permissoes = conexao.Query<TipoValor>(sql);

                foreach (var permissao in permissoes)
                {
                    int id = Model.Tipo.RetornaIdDeValor(tipos, permissao.Valor, permissao.Tipo, stringConexao);

                    // Rows whose value resolves to an id of 0 are skipped instead of yielded.
                    if (id != 0)
                        yield return new Filtro(permissao.Tipo, id, permissao.Valor);
                }
            }
        }

        public static IEnumerable<Filtro> GetFiltrosPadrao(int idUsuario, string stringConexao)
        {
            var tipos = Model.Tipo.RetornaTipos(stringConexao, false).ToList();

            using (var conexao = new SQLiteConnection(stringConexao))
            {
                var sql = "Select Id_Tipo 'Tipo', Valor From X_Usuario_Permissao Where Id_Usuario = @idUsuario";

                var permissoes = conexao.Query<TipoValor>(sql, new { idUsuario });

                foreach (var permissao in permissoes)
                {
                    int id = Model.Tipo.RetornaIdDeValor(tipos, permissao.Valor, permissao.Tipo, stringConexao);

                    if (id != 0)
                        yield return new Filtro(permissao.Tipo, id, permissao.Valor);
                }
            }
        }

        private class TipoValor
        {
            public eTipoColuna Tipo { get; set; }

            public string Valor { get; set; }
        }
    }
}
