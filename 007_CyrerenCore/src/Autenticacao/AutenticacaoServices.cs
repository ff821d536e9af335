/*
 * Keeps the administrator password in step between the local SQLite security table and the cloud
 * CRM API. AutenticacaoServices reads and writes the one-row X_Seguranca table through Dapper.
 * SenhaAdminServices calls the API keyed by the licence key, where a success status means yes and
 * anything else means no. SincronizaSenhaBancoNuvemAsync first pushes an enabled local password to
 * the cloud when the cloud has none. It then enables local security if the cloud now has a
 * password, and otherwise throws.
 */
using Cyreren.Core.Services;
using System;
using System.Net.Http;
using System.Threading.Tasks;
using System.Data.SQLite;
using Dapper;
using Cyreren.Core.Model;

namespace Cyreren.Core.Autenticacao
{
    public static class AutenticacaoServices
    {
        public async static Task<bool> PossuiSegurancaHabilitadaLocalmenteAsync(string stringConexao)
        {
            // QuerySingleOrDefault yields false when the table has no rows and throws when it has
            // more than one.
            var sql = @"Select Seguranca_Habilitada 'SegurancaHabilitada' From X_Seguranca;";
            using (var conexao = new SQLiteConnection(stringConexao))
                return await conexao.QuerySingleOrDefaultAsync<bool>(sql);
        }

        public static string GetSenhaLocal(string stringConexao)
        {
            // QuerySingle throws on zero or several rows, so the sync checks that security is
            // enabled before calling this.
            var sql = @"Select Senha_Admin 'Senha' From X_Seguranca;";
            using (var conexao = new SQLiteConnection(stringConexao))
                return conexao.QuerySingle<string>(sql);
        }

        public static void HabilitaSegurancaLocalmente(string stringConexao)
        {
            // Delete then insert leaves exactly one row, which the single-row reads above rely on;
            // the password column gets the literal in the SQL, not a caller value.
            var sql = @"Delete From X_Seguranca; Insert Into X_Seguranca(Seguranca_Habilitada, Senha_Admin) Values(1, 'temp123');";
            using (var conexao = new SQLiteConnection(stringConexao))
                conexao.Execute(sql);
        }
    }

    /// <summary>
    /// Thrown when neither a cloud password nor a cloud login exists, so callers can tell that case
    /// apart from the generic exception raised when a login already exists.
    /// </summary>
    public class SenhaAdminNaoCadastrada : Exception
    {
        public SenhaAdminNaoCadastrada() : base() { }
    }

    public static class SenhaAdminServices
    {
        public static async Task SincronizaSenhaBancoNuvemAsync(string stringConexao, string chaveLicenca)
        {
            if (stringConexao == null)
                throw new ArgumentNullException(nameof(stringConexao));
            if (chaveLicenca == null)
                throw new ArgumentNullException(nameof(chaveLicenca));
            // Blank local passwords are never uploaded, and this method never overwrites an
            // existing cloud password.
            if (await AutenticacaoServices.PossuiSegurancaHabilitadaLocalmenteAsync(stringConexao))
            {
                var senhaLocal = AutenticacaoServices.GetSenhaLocal(stringConexao);
                if (!String.IsNullOrWhiteSpace(senhaLocal))
                {
                    if (!await PossuiSenhaNuvemAsync(chaveLicenca))
                        await AtualizaSenhaNuvem(chaveLicenca, senhaLocal);
                }
            }

            // Asked again because the upload above may have just created the password. Success
            // leaves local security enabled; every other path ends in an exception.
            if (await PossuiSenhaNuvemAsync(chaveLicenca))
                AutenticacaoServices.HabilitaSegurancaLocalmente(stringConexao);
            else
            {
                if (await PossuiLoginNaNuvemAsync(chaveLicenca))
                    throw new Exception("Já há um outro banco com senha de administrador.");
                else
                    throw new SenhaAdminNaoCadastrada();
            }

            if (await AutenticacaoServices.PossuiSegurancaHabilitadaLocalmenteAsync(stringConexao))
            {
                await PossuiSenhaNuvemAsync(chaveLicenca);
            }
        }

        private static async Task<bool> PossuiSenhaNuvemAsync(string chaveLicenca)
        {
            using (var http = CRMServices.GetApi())
            {
                var url = $"clientes/{chaveLicenca}/administracao/existeSenhaCadastrada";
                var resposta = await http.GetAsync(url);
                // Any non-success status, including server errors, reads as no password.
                return resposta.IsSuccessStatusCode;
            }
        }

        public static async Task<bool> ValidaSenhaAsync(string chaveLicenca, string senha)
        {
            using (var http = CRMServices.GetApi())
            {
                var url = $"clientes/{chaveLicenca}/administracao/validasenha/{senha}";
                var resposta = await http.GetAsync(url);
                // True only for a success status; the API decides whether the password matches.
                return resposta.IsSuccessStatusCode;
            }
        }

        public static async Task AtualizaSenhaNuvem(string chaveLicenca, string senha)
        {
            using (var http = CRMServices.GetApi())
            {
                var url = $"clientes/{chaveLicenca}/administracao/atualizaSenha/{senha}";
                await http.PostAsync(url, null);
            }
        }


        internal static async Task<bool> PossuiLoginNaNuvemAsync(string chave)
        {
            var cliente = await CRMServices.GetClienteCRMAsync(chave);
            // A missing client is raised as an error rather than treated as no login, so the
            // sync's exception path can also end with this message.
            if (cliente == null)
                throw new Exception("Cliente não encontrado");
            return cliente.PossuiLoginNaNuvem;
        }
    }
}
