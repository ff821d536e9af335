/*
 * Runs a sales import end to end: it validates inputs, works on a temporary database path, copies
 * the result over the original file, then records history, makes a backup and optionally uploads
 * to the cloud and to mobile. ImportarVendasAsync drives the sequence and reports progress
 * fractions from 0 to 1, and the private helpers each log their own start, success or error.
 * Failures in the main steps are logged and rethrown, while backup, uploads, the CRM date update
 * and temp cleanup only log and carry on. ExcluirVendasAsync is a separate path that deletes a
 * date range directly in the given database file.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Cyreren.Core.Autenticacao;
using Cyreren.Core.Helpers;
using Cyreren.Core.Services;
using Cyreren.Integrador.Exceptions;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Model.FonteDados;
using Cyreren.Integrador.Services.Backup;
using Serilog;

namespace Cyreren.Integrador.Services
{
    public static class IntegracaoServices
    {
        /// <summary>
        /// The schema upgrade runs on the temporary path before the import writes into it. Import,
        /// password sync, geolocation, optimisation and the date update all target the temporary
        /// path, so the original file is overwritten only after they all succeed. Each destination
        /// in the result is NaoSincronizado when not requested, Sincronizado on success or Falha on
        /// failure.
        /// </summary>
        public static async Task<ImportarVendasResultado> ImportarVendasAsync(FonteDados fonteDados, string caminhoBanco,
            string licenca, string token, ImportarVendasOptions options, IProgress<ProgressoIntegracao> progresso,
            CancellationToken cancellationToken)
        {
            Log.Information("[Adicionar vendas]: Iniciando...");
            var sw = Stopwatch.StartNew();

            try
            {
                progresso?.Report(new ProgressoIntegracao(0, eStatusIntegracao.Iniciando));

                //Valida parâmetros
                ValidaParametros();
                //Trata diretórios
                TrataDiretorios();
                //Cria banco se não existir
                BancoServices.CriaBancoSeNaoExistir(caminhoBanco, licenca);
                //Cria banco temporario
                var bancoTemporario = await CriaBancoTemporarioAsync(caminhoBanco);
                // Opened on the temporary path, not on caminhoBanco, so every change made through
                // bancoDestino stays off the original until the copy below.
                var bancoDestino = new BancoSQLite(bancoTemporario, licenca);
                //Atualiza versão do banco, se necessário
                await DatabaseUpgradeService.AtualizaBancoSeNecessarioAsync(bancoTemporario, licenca);
                //Realiza a importação no banco temporário
                var periodoImportado = await bancoDestino.ImportarVendasAsync(fonteDados, options, progresso, cancellationToken);
                //Tenta sincronizar senha admin do banco com o banco de senhas na nuvem
                try
                {
                    // A database without a registered admin password is not an error here. Any
                    // other exception from the sync aborts the import before geolocation.
                    await SenhaAdminServices.SincronizaSenhaBancoNuvemAsync(bancoDestino.StringConexao, licenca);
                }
                catch (SenhaAdminNaoCadastrada)
                {
                    //Do nothing
                }
                //Geolocaliza pendentes
                progresso?.Report(new ProgressoIntegracao(.7, eStatusIntegracao.Geolocalizando));
                await bancoDestino.GeolocalizaClientesPendentes(Path.GetDirectoryName(caminhoBanco));
                //Otimiza banco
                progresso?.Report(new ProgressoIntegracao(.75, eStatusIntegracao.Compactando));
                await bancoDestino.OtimizaBancoAsync();
                //Atualiza data de importação                
                await bancoDestino.AtualizaDataIntegracao(DateTime.UtcNow);
                //Copia o arquivo temporário para a localização original e remove o temporário
                CopiaBancoTemporarioParaLocalOriginal(bancoTemporario, caminhoBanco);
                //Adiciona uma entrada no histórico
                var idHistorico = HistoricoServices.IncluiHistoricoSucesso(caminhoBanco, options.ApagarVendasExistentes ? "Substituir vendas" : "Adicionar vendas",
                  fonteDados.Caminho, options.Automatico);
                //Backup local
                BackupLocal(bancoTemporario, idHistorico);
                //Envia para a cloud
                eSincronizacaoBanco enviadoParaNuvem = eSincronizacaoBanco.NaoSincronizado;
                eSincronizacaoBanco enviadoParaMobile = eSincronizacaoBanco.NaoSincronizado;
                // With both flags false, both results stay NaoSincronizado and the CRM date update
                // is skipped. The uploads read bancoTemporario, which File.Copy left in place with
                // the same content as the new original.
                if (options.EnviarParaANuvem || options.EnviarParaMobile)
                {
                    if (options.EnviarParaANuvem)
                    {
                        progresso?.Report(new ProgressoIntegracao(.8, eStatusIntegracao.EnviandoParaNuvem));
                        bool enviado = await EnviaParaNuvem(bancoTemporario, licenca);
                        // A false result covers both a database with security disabled and an
                        // upload error, and both are reported as Falha.
                        enviadoParaNuvem = enviado ? eSincronizacaoBanco.Sincronizado : eSincronizacaoBanco.Falha;
                    }

                    // Runs whatever the cloud outcome was, so a failed cloud upload does not skip
                    // the mobile one.
                    if (options.EnviarParaMobile)
                    {
                        progresso?.Report(new ProgressoIntegracao(.9, eStatusIntegracao.EnviandoParaMobile));
                        bool enviado = await EnviaMobile(licenca, token, bancoTemporario);
                        enviadoParaMobile = enviado ? eSincronizacaoBanco.Sincronizado : eSincronizacaoBanco.Falha;
                    }
                    //Atualiza data de modificação na nuvem/mobile
                    await AtualizaDataModificacaoAsync(enviadoParaNuvem == eSincronizacaoBanco.Sincronizado,
                        enviadoParaMobile == eSincronizacaoBanco.Sincronizado);
                }
                //Limpa arquivos temporários
                LimpaArquivosTemporarios();
                progresso?.Report(new ProgressoIntegracao(1, eStatusIntegracao.Finalizado));
                // Integer division truncates twice. For example, 119,999 ms becomes 119 s and then
                // 1 minute, so any run under a minute logs 0.
                var minutos = (sw.ElapsedMilliseconds / 1000) / 60;
                Log.Information($"[Adicionar vendas]: Concluído com sucesso em {minutos:N0} minuto(s)");
                return new ImportarVendasResultado()
                {
                    PeriodoImportado = periodoImportado,
                    Cloud = enviadoParaNuvem,
                    Mobile = enviadoParaMobile
                };

                //Valida os parâmetros
                void ValidaParametros()
                {
                    // caminhoBanco is checked by ValidaBanco, which throws when the path is blank
                    // or the file does not exist.
                    if (string.IsNullOrWhiteSpace(licenca)) throw new ArgumentNullException(nameof(licenca));
                    if (fonteDados == null) throw new ArgumentNullException(nameof(fonteDados));
                    ValidaBanco(caminhoBanco);
                }

                //Atualiza as datas de sincronização do cliente
                async Task AtualizaDataModificacaoAsync(bool nuvemSincronizada, bool mobileSincronizado)
                {
                    try
                    {
                        // Only the fields for destinations that succeeded are set. When both
                        // uploads failed, the patch is still sent with neither date filled.
                        var payload = new CRMServices.ClientePatch();

                        if (nuvemSincronizada)
                            payload.UltimaAtualizacaoCloud = DateTime.UtcNow;

                        if (mobileSincronizado)
                            payload.UltimaAtualizacaoMobile = DateTime.UtcNow;

                        await CRMServices.AtualizaCliente(payload, token);
                        Log.Information("[Atualiza data de sincronização com a nuvem]: Data atualizada");
                    }
                    catch (Exception ex)
                    {
                        // A CRM failure is logged as a warning and swallowed, so it does not turn
                        // a finished import into an error.
                        Log.Warning(ex, "[Atualiza data de sincronização com a nuvem]: Erro");
                    }
                }
            }
            catch (ValidacaoArquivoImportacaoException ex)
            {
                // Validation errors from the import file log their count before being rethrown
                // unchanged. The finally block logs completion on success and on failure alike.
                Log.Error(ex, $"[Adicionar vendas]: {ex.Erros.Count} erro(s)");
                throw;
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Adicionar vendas]: Erro");
                throw;
            }
            finally
            {
                Log.Information($"[Adicionar vendas]: Finalizado");
            }
        }

        private static void CopiaBancoTemporarioParaLocalOriginal(string bancoTemporario, string bancoOriginal)
        {
            Log.Information($"[Copia banco para local original]: Iniciando cópia de '{bancoTemporario}' para '{bancoOriginal}'...");
            try
            {
                // Overwrite is enabled so an existing original is replaced. A copy failure is
                // logged and rethrown, which fails the whole import.
                File.Copy(bancoTemporario, bancoOriginal, true);
                Log.Information($"[Copia banco para local original]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Copia banco para local original]: Erro");
                throw;
            }
            finally
            {
                Log.Information($"[Copia banco para local original]: Finalizado");
            }
        }

        public static async Task ExcluirVendasAsync(string caminhoBanco, string licenca,
            DateTime dataInicial, DateTime dataFinal)
        {
            //Valida parâmetros
            ValidaParametros();
            //Exclui            
            BancoSQLite banco = new BancoSQLite(caminhoBanco, licenca);
            await banco.DeletePeriodoAsync(dataInicial, dataFinal);

            void ValidaParametros()
            {
                if (string.IsNullOrWhiteSpace(caminhoBanco)) throw new ArgumentNullException(nameof(caminhoBanco));
                if (string.IsNullOrEmpty(licenca)) throw new ArgumentNullException(nameof(licenca));
                // Path.GetExtension keeps the dot, which is removed and lower-cased before the
                // comparison. For example, 'vendas.DB' gives '.DB', then 'db', and passes, while
                // 'vendas.sqlite' fails.
                if (Path.GetExtension(caminhoBanco).Replace(".", "").ToLower() != "db") throw new Exception("Arquivo de banco de dados inválido em " + caminhoBanco);
                if (!File.Exists(caminhoBanco)) throw new Exception("Banco de dados não encontrado em " + caminhoBanco);
                // DateTime.MinValue marks a missing date, which is what ParametersServices yields
                // when data-inicial or data-final is absent. Equal dates pass, since only
                // dataInicial > dataFinal is rejected.
                if (dataInicial == DateTime.MinValue) throw new Exception("Data inicial inválida");
                if (dataFinal == DateTime.MinValue) throw new Exception("Data final inválida");
                if (dataInicial > dataFinal) throw new Exception("A data inicial deve ser menor que a data final");
            }
        }

        private static async Task<string> CriaBancoTemporarioAsync(string caminhoOrigem)
        {
            return await FileHelpers.GetTemporaryFileAsync(caminhoOrigem);
        }

        private static void ValidaBanco(string caminhoBanco)
        {
            Log.Information($"[Valida banco]: Iniciando...");
            try
            {
                // Errors are logged here and rethrown, so the caller logs them again under its own
                // tag.
                if (string.IsNullOrWhiteSpace(caminhoBanco)) throw new Exception("Caminho do banco obrigatório");
                if (!File.Exists(caminhoBanco)) throw new Exception("Banco não encontrado em " + caminhoBanco);
                Log.Information($"[Valida banco]: Banco validado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Valida banco]: Erro");
                throw;
            }
        }

        internal static void TrataDiretorios()
        {
            var pasta = PastasPadrao.GetPastaTemporaria();
            // Creates the temporary folder when it is absent. LimpaArquivosTemporarios later
            // enumerates the same folder.
            if (!Directory.Exists(pasta))
                Directory.CreateDirectory(pasta);
        }

        /// <summary>
        /// Faz um backup local do banco
        /// </summary>
        internal static void BackupLocal(string banco, int idHistorico)
        {
            // A failed backup is logged only as a warning, and the import still reports success.
            try
            {
                BackupManager backup = new BackupManager();
                backup.CreateBackup(banco, idHistorico);
                Log.Information("[Backup local]: Backup local realizado");
            }
            catch (Exception ex)
            {
                Log.Warning(ex, "[Backup local]: Erro");
            }
        }

        private static async Task<bool> EnviaParaNuvem(string caminhoBanco, string licenca)
        {
            Log.Information("[Validar envio para a nuvem]: Iniciando...");
            try
            {
                var banco = new BancoSQLite(caminhoBanco, licenca);

                // A database with security disabled is not uploaded. The method returns false
                // here, just as it does for an upload error.
                if (!banco.SegurancaEstaHabilitada())
                {
                    Log.Warning("[Validar envio para a nuvem]: Banco com segurança desabilitada. Não será enviado para a nuvem.");
                    return false;
                }

                await CloudUploadServices.SendDatabaseAsync(caminhoBanco, licenca);
                Log.Information("[Validar envio para a nuvem]: Enviado com sucesso");
                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Validar envio para a nuvem]: Erro");
                return false;
            }
        }

        private static async Task<bool> EnviaMobile(string licenca, string token, string databasePath)
        {
            // This check throws outside the try, so unlike upload errors it propagates. Within
            // ImportarVendasAsync, licenca is already validated, so it does not trigger there.
            if (string.IsNullOrWhiteSpace(licenca)) throw new ArgumentNullException(nameof(licenca));
            Log.Information($"[Envia para mobile]: Iniciando...");

            try
            {
                await MobileDatabaseService.CreateAndUploadMobileDatabase(databasePath, token, licenca);

                Log.Information($"[Envia para mobile]: Atualizado");
                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Envia para mobile]: Erro");
                return false;
            }
        }

        internal static void LimpaArquivosTemporarios()
        {
            Log.Information($"[Limpeza de arquivos temporários]: Iniciando...");
            try
            {

                // Each file is handled on its own: a failure deleting one logs a warning and the
                // loop moves on to the next. An error while listing the folder is caught by the
                // outer handler.
                foreach (var arquivo in Directory.GetFiles(PastasPadrao.GetPastaTemporaria()))
                {
                    var info = new FileInfo(arquivo);
                    // Only files created more than a day ago are removed, so files from recent
                    // runs are kept. At 10:00 today the cutoff is 10:00 yesterday, so a file
                    // created at 09:00 yesterday is deleted and one from 11:00 yesterday is kept.
                    if (info.CreationTime < DateTime.Now.AddDays(-1))
                    {
                        try
                        {
                            info.Delete();
                        }
                        catch (Exception ex)
                        {
                            Log.Warning(ex, "[Limpeza de arquivos temporários]: Erro ao excluir arquivo " + arquivo);
                        }
                    }
                }

                Log.Information($"[Limpeza de arquivos temporários]: Concluído");
            }
            catch (Exception ex)
            {
                Log.Warning(ex, $"[Limpeza de arquivos temporários]: Erro");
            }
        }
    }
}
