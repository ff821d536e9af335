using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Cyreren.Core.Helpers;
using Cyreren.Core.Licenciamento;
using Cyreren.Integrador.Exceptions;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Properties;
using Cyreren.Integrador.Services;
using Serilog;

namespace Cyreren.Integrador
{
    /// <summary>
    /// The run without windows, started with arguments (the task that frmAgendamento registers,
    /// or the legacy positional form): one import of a file or query, or the deletion of a period.
    /// A failure is recorded in the history and e-mailed to -email-log. Returns the exit code, 0
    /// on success.
    /// </summary>
    public static class ExecucaoAutomatica
    {
        public static async Task<int> ExecutarAsync(string[] args)
        {
            eTipoOperacao tipoOperacao;
            string banco, arquivo, arquivoLog, emailLog, operacao;
            bool apagar = false, cloud = false, adicionaDataExistente = false;
            DateTime dataInicial = DateTime.MinValue, dataFinal = DateTime.MinValue;

            try
            {
                tipoOperacao = ParametersServices.GetTipoOperacao(args);
                switch (tipoOperacao)
                {
                    case eTipoOperacao.ImportacaoArquivo:
                        var parametrosArquivo = ParametersServices.GetParametrosImportacaoArquivo(args);
                        (banco, arquivo, arquivoLog, emailLog) = (parametrosArquivo.Banco, parametrosArquivo.ArquivoVendas, parametrosArquivo.ArquivoLog, parametrosArquivo.EmailLog);
                        (apagar, cloud, adicionaDataExistente) = (parametrosArquivo.Apagar, parametrosArquivo.Cloud, parametrosArquivo.AdicionaDataExistente);
                        break;

                    case eTipoOperacao.ImportacaoQuery:
                        var parametrosQuery = ParametersServices.GetParametrosImportacaoQuery(args);
                        (banco, arquivo, arquivoLog, emailLog) = (parametrosQuery.Banco, parametrosQuery.ArquivoQuery, parametrosQuery.ArquivoLog, parametrosQuery.EmailLog);
                        (apagar, cloud, adicionaDataExistente) = (parametrosQuery.Apagar, parametrosQuery.Cloud, parametrosQuery.AdicionaDataExistente);
                        break;

                    default:
                        var parametrosExcluir = ParametersServices.GetParametrosExclusao(args);
                        (banco, arquivo, arquivoLog, emailLog) = (parametrosExcluir.Banco, "", parametrosExcluir.ArquivoLog, parametrosExcluir.EmailLog);
                        (dataInicial, dataFinal) = (parametrosExcluir.DataInicial, parametrosExcluir.DataFinal);
                        break;
                }
            }
            catch (Exception ex)
            {
                // Without valid arguments there is no database or e-mail to report to.
                Log.Error(ex, "[Execução automática]: Parâmetros inválidos: {Argumentos}", string.Join(" ", args));
                return 2;
            }

            if (!string.IsNullOrWhiteSpace(arquivoLog))
                ConfiguraLog(arquivoLog);

            operacao = tipoOperacao == eTipoOperacao.Exclusao ? "Excluir período" : apagar ? "Substituir vendas" : "Adicionar vendas";
            Log.Information("[Execução automática]: {Operacao} em {Banco}", operacao, banco);

            Licenca licenca = null;
            try
            {
                PreparaPreferencias();

                licenca = await Licenca.GetLicencaAsync(eSistema.Integrador);
                if (licenca == null || string.IsNullOrWhiteSpace(licenca.Chave))
                    throw new Exception("Licença de uso não encontrada neste computador");
                if (licenca.StatusLicenca == eStatusLicenca.LicencaBloqueada)
                    throw new Exception("Licença de uso não habilitada");

                if (tipoOperacao == eTipoOperacao.Exclusao)
                {
                    await IntegracaoServices.ExcluirVendasAsync(banco, licenca.Chave, dataInicial, dataFinal);
                    HistoricoServices.IncluiHistoricoSucesso(banco, operacao, "", true);
                }
                else
                {
                    var fonteDados = FonteDadosFactory.GetFonteDadosFromParametros(args);
                    var importacao = PreferenciasServices.GetPreferencias().Importacao;
                    var options = new ImportarVendasOptions
                    {
                        ApagarVendasExistentes = apagar,
                        EnviarParaANuvem = cloud,
                        EnviarParaMobile = false,
                        AdicionaDataExistente = adicionaDataExistente,
                        // A query's first row holds its column names.
                        PossuiCabecalho = tipoOperacao == eTipoOperacao.ImportacaoQuery || importacao.PossuiCabecalho,
                        SeparadorDecimal = importacao.SeparadorDecimal,
                        Normaliza = importacao.Normalizar,
                        Automatico = true,
                    };

                    // No token without a login: nothing is sent to the mobile database here.
                    await IntegracaoServices.ImportarVendasAsync(fonteDados, banco, licenca.Chave, null, options, null, CancellationToken.None);
                }

                Log.Information("[Execução automática]: Concluída com sucesso");
                return 0;
            }
            catch (ValidacaoArquivoImportacaoException ex)
            {
                Log.Warning("[Execução automática]: {Quantidade} erro(s) de validação", ex.Erros.Count);
                Registra(() => HistoricoServices.IncluiHistoricoErroValidacao(banco, operacao, arquivo, true, ex.Erros));
                await EnviaEmailAsync(emailLog, () => EmailServices.EmailErroIntegracaoDados(emailLog, Path.GetFileName(arquivo), Path.GetFileName(banco),
                    ex.Erros.Select(erro => new EmailServices.ErroIntegracaoEmail(erro.Descricao, erro.NumeroLinha, erro.Conteudo)).ToList(), licenca?.Chave ?? ""));
                return 1;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Execução automática]: Erro");
                Registra(() => HistoricoServices.IncluiHistoricoErroGenerico(banco, operacao, arquivo, true, ex.Message));
                await EnviaEmailAsync(emailLog, () => EmailServices.EmailErroIntegracaoGeral(emailLog, Path.GetFileName(arquivo), Path.GetFileName(banco), ex.Message, licenca?.Chave ?? ""));
                return 1;
            }
            finally
            {
                Log.CloseAndFlush();
            }
        }

        /// <summary>
        /// Daily log files in the Integrador folder, and also in arquivoLog when the automatic run
        /// names one (-arquivo-log).
        /// </summary>
        public static void ConfiguraLog(string arquivoLog = null)
        {
            var configuracao = new LoggerConfiguration()
                .MinimumLevel.Information()
                .WriteTo.File(Path.Combine(PastasPadrao.GetPastaIntegrador(), "logs", "integrador-.log"),
                    rollingInterval: RollingInterval.Day, retainedFileCountLimit: 30);

            if (!string.IsNullOrWhiteSpace(arquivoLog))
                configuracao = configuracao.WriteTo.File(arquivoLog);

            Log.CloseAndFlush();
            Log.Logger = configuracao.CreateLogger();
        }

        /// <summary>
        /// Moves the legacy settings to preferencias.json and makes sure an import layout exists:
        /// the standard one on a first opening, the legacy one for an install that had settings;
        /// and the Excel layout file.
        /// </summary>
        public static void PreparaPreferencias()
        {
            Directory.CreateDirectory(PastasPadrao.GetPastaIntegrador());

            var primeiraAbertura = !File.Exists(FileHelpers.GetIntegradorFile("preferencias.json"))
                && string.IsNullOrEmpty(Settings.Default.caminhoBanco);

            PreferenciasServices.MigraPreferenciasParaJson();
            PreferenciasServices.CriaLayoutSeNaoExistir(primeiraAbertura);

            // The column letters the Excel source reads (the installer's file): the shipped copy when missing.
            var layoutXls = Path.Combine(PastasPadrao.GetPastaIntegrador(), "NewLayoutXLS.txt");
            if (!File.Exists(layoutXls))
                using (var recurso = typeof(ExecucaoAutomatica).Assembly.GetManifestResourceStream("Cyreren.Integrador.Services.NewLayoutXLS.txt"))
                using (var arquivo = File.Create(layoutXls))
                    recurso.CopyTo(arquivo);
        }

        /// <summary>
        /// Records a failure in the history; an error there is logged, not thrown (the screen's
        /// import records its failures through it too).
        /// </summary>
        internal static void Registra(Action incluiHistorico)
        {
            try
            {
                incluiHistorico();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Histórico]: Erro ao gravar");
            }
        }

        private static async Task EnviaEmailAsync(string emailLog, Func<Task> envia)
        {
            if (string.IsNullOrWhiteSpace(emailLog))
                return;

            try
            {
                await envia();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Execução automática]: Erro ao enviar email de erro");
            }
        }
    }
}
