/*
 * Loads and stores the program's access-security settings, an enabled flag and an administrator
 * password, in the X_Seguranca table through Dapper. The two-argument constructor reads them once.
 * Salvar writes the current property values back, using the connection string kept from that
 * constructor.
 */
using System.Data;
using System.Data.SQLite;
using Dapper;
using Cyreren.Services.Helpers;

namespace Cyreren.Services.Seguranca;

/// <summary>
/// Propriedades referentes as definições de permissões de acesso ao programa.
/// </summary>
public class Seguranca
{
    private string _stringConexao;
    public Seguranca()
    {
        
    }

    public Seguranca(string stringConexao, string chaveLicenca)
    {
        _stringConexao = stringConexao;

        var sql = "Select Seguranca_Habilitada 'SegurancaHabilitada', Senha_Admin 'SenhaAdministrador' From X_Seguranca;";

        using (IDbConnection conn = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
        {
            // Dapper maps the aliased columns onto properties. With no row, the defaults stay:
            // security off and an empty password.
            var seguranca = conn.QueryFirstOrDefault<Seguranca>(sql);
            if (seguranca != null)
            {
                SegurancaHabilitada = seguranca.SegurancaHabilitada;
                SenhaAdministrador = seguranca.SenhaAdministrador;
            }
        }
    }

    /// <summary>
    /// Indica se a segurança da aplicação está habilitada.
    /// </summary>
    public bool SegurancaHabilitada { get; set; }
    
    /// <summary>
    /// Senha do Administrador do programa.
    /// </summary>
    public string SenhaAdministrador { get; set; } = "";

    public void Salvar()
    {
        // The flag is stored as an integer, 1 for enabled and 0 otherwise.
        var habilitada = SegurancaHabilitada ? 1 : 0;

        // Deleting before inserting leaves the table with a single row after each save.
        var sql = @"Delete From X_Seguranca;
                        Insert Into X_Seguranca(Seguranca_Habilitada, Senha_Admin)
                        Values(@Habilitada, @Senha);";

        using IDbConnection conn = DatabaseHelpers.GetConnection(_stringConexao);
        conn.Execute(sql, new { Habilitada = habilitada, Senha = SenhaAdministrador });
    }
}
