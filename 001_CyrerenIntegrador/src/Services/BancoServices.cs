using System.Data.SQLite;
using System.IO;
using Cyreren.Core.Helpers;
using Dapper;
using Serilog;

namespace Cyreren.Integrador.Services
{
    /// <summary>
    /// Creates the sales database the import writes into. The schema is the script
    /// BancoVendas.sql, shipped inside the assembly.
    /// </summary>
    public static class BancoServices
    {
        /// <summary>
        /// A missing or empty (0-byte) file is a new database: it gets the whole empty schema and
        /// then the password derived from the licence. Any other file is left as it is.
        /// </summary>
        public static void CriaBancoSeNaoExistir(string caminhoBanco, string licenca)
        {
            if (File.Exists(caminhoBanco) && new FileInfo(caminhoBanco).Length > 0)
                return;

            Log.Information("[Cria banco]: Criando banco em {0}", caminhoBanco);

            using (var conexao = new SQLiteConnection($"Data Source={caminhoBanco};Version=3;"))
            {
                conexao.Execute(GetScript());
            }

            DatabaseHelpers.AplicaSenha(caminhoBanco, licenca);
        }

        private static string GetScript()
        {
            using (var stream = typeof(BancoServices).Assembly.GetManifestResourceStream("Cyreren.Integrador.Services.BancoVendas.sql"))
            using (var reader = new StreamReader(stream))
                return reader.ReadToEnd();
        }
    }
}
