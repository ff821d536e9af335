using Serilog;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services;
using Cyreren.Services.Data;
using Cyreren.Services.Model;
using ArgumentNullExceptionExtensions = ValraRen.Helpers.Extensions.ArgumentNullExceptionExtensions;

namespace ValraRen.Services
{
    using VirtualDatabase = ValraRen.VirtualDatabase.DataModel.Database;

    /// <summary>
    /// Fornece métodos inicializadores e validadores para o banco de dados, retornando o Database configurado.
    /// </summary>
    public static class VirtualDatabaseServices
    {
        /// <summary>
        /// Adquire o banco de dados da aplicação.
        /// </summary>
        /// <param name="chaveLicenca">Chave da licença</param>
        /// <param name="usuario">Usuário</param>
        /// <param name="permissoes">Permissões do usuário</param>
        /// <param name="progresso">Progresso</param>
        /// <returns>Banco virtual pronto para uso</returns>
        /// <exception cref="Exception">Caso ocorra um erro na criação do banco.</exception>
        public static async Task<VirtualDatabase> GetVirtualDatabaseCloudAsync(string chaveLicenca, Usuario usuario, List<ConjuntoPermissao> permissoes, IProgress<double> progresso)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(chaveLicenca, usuario);


            // A failed download is only logged, so the cloud path falls back to whatever copy
            // already sits at the cloud database path.
            try
            {
                await CloudDatabaseServices.DownloadBancoNuvemAsync(chaveLicenca);
            }
            catch (Exception ex)
            {
                Log.Warning(ex, "[Cyreren Cloud]: Erro ao baixar novo banco");
            }

            // This reuses the local loader so the downloaded copy goes through the same validation
            // and migration as any local file.
            return await GetVirtualDatabaseLocalAsync(Cyreren.Services.CloudDatabaseServices.GetCloudDatabasePath(),chaveLicenca, usuario, permissoes, progresso);
        }




        /// <summary>
        /// Adquire o banco de dados a partir de um caminho específico.
        /// </summary>
        /// <param name="caminhoBanco">Caminho do banco</param>
        /// <param name="chaveLicenca">Chave da licença</param>
        /// <param name="usuario">Usuário</param>
        /// <param name="permissoes">Permissões do usuário</param>
        /// <param name="progresso">Progresso</param>
        /// <returns>Objeto Database pronto para uso</returns>
        /// <exception cref="Exception">Quando não existir um banco de dados no caminho ou o mesmo não estiver num formato válido,<br/>
        /// ou quando a licença acusar diferença com as do usuário e dos usuários que acessam o banco</exception>
        public static async Task<VirtualDatabase> GetVirtualDatabaseLocalAsync(string caminhoBanco, string chaveLicenca, Usuario usuario, List<ConjuntoPermissao> permissoes, IProgress<double> progresso)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(chaveLicenca, usuario, caminhoBanco);

            // Only a found, valid database matching the license passes; the three other listed
            // statuses throw, and any status not listed here falls through unchecked.
            switch (DatabaseServices.ValidaBancoCompleto(caminhoBanco, chaveLicenca))
            {
                case eStatusBancoCompleto.BancoEncontradoEValidoEDaLicenca:
                    break;
                case eStatusBancoCompleto.BancoInvalido:
                    throw new Exception("Banco de dados \"" + caminhoBanco + "\" não reconhecido. Verifique se o mesmo não está corrompido e se sua licença é compatível com esse banco.");
                // The access-denied status is reported to the user as the database not being found
                // at the path.
                case eStatusBancoCompleto.BancoAcessoNegado:
                    throw new Exception("Banco de dados não encontrado em \"" + caminhoBanco + "\"");
                case eStatusBancoCompleto.VersaoAntigaIncompativel:
                    throw new Exception("O banco de dados em " + caminhoBanco +
                                        " está em um formato muito antigo, e não é mais suportado pelo Cyreren. Tente atualizar a versão do Cyreren Integrador em seu servidor para gerar um banco de dados mais recente.");
            }

            // Migration runs only after validation has passed, and the version it returns is what
            // the virtual database is built from, not the raw path.
            var versaoBanco = await DatabaseServices.MigraVersaoBanco(caminhoBanco, chaveLicenca, true);

            return await VirtualDatabase.GetVirtualDatabase(versaoBanco, chaveLicenca, usuario, permissoes, progresso);
        }

        /// <summary>
        /// Adquire o banco de dados da demonstração.
        /// </summary>
        /// <param name="progresso">Progresso</param>
        /// <returns>Banco virtual de demonstração pronto para uso</returns>
        public static async Task<VirtualDatabase> GetVirtualDatabaseDemonstracaoAsync(IProgress<double> progresso)
        {
            // The demo copy always lives in a fixed file under the roaming application data
            // folder.
            string caminhoBanc = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Cyreren\\Demonstracao.db";

            switch (DatabaseServices.ValidaBancoDemonstracao(caminhoBanc))
            {
                case eStatusBancoDemonstracao.BancoNaoEncontrado:
                    throw new Exception("Banco de demonstração não encontrado em " + caminhoBanc + ".");
                case eStatusBancoDemonstracao.BancoInvalido:
                    throw new Exception("Banco de demonstração inválido em " + caminhoBanc + ". Tente reinstalar o Cyreren para corrigir o problema.");
                // An empty demo database is reported with the same message as an invalid one,
                // since reinstalling is the remedy for both.
                case eStatusBancoDemonstracao.BancoVazio:
                    throw new Exception("Banco de demonstração inválido em " + caminhoBanc + ". Tente reinstalar o Cyreren para corrigir o problema.");
            }

            // The demo database dates are updated before loading, so this step runs on every demo
            // open.
            DatabaseServices.AtualizaDataBancoDemo(caminhoBanc);

            return await VirtualDatabase.GetVirtualDatabase(caminhoBanc, progresso);
        }
    }

}
