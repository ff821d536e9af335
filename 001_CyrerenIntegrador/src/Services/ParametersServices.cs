/*
 * Parses command-line arguments into operation types and parameter objects, accepting two layouts.
 * A -banco token selects the named-option layout, where args[0] is the command and
 * GetComandoOpcoes groups the remaining tokens by option. Otherwise the arguments are read by
 * position. Each Get method repeats the layout test, and in the named layout a parameter method
 * throws ArgumentException when args[0] names a different command.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cyreren.Integrador.Helpers.Extensions;
using Cyreren.Integrador.Model;

namespace Cyreren.Integrador.Services
{
    public static class ParametersServices
    {
        #region Métodos públicos
        public static eTipoOperacao GetTipoOperacao(string[] args)
        {
            if (args == null || args.Length == 0)
                throw new ArgumentException("Argumentos obrigatórios");

            // In the named layout, an unknown command throws. In the positional layout, only an
            // exact trimmed 'excluir' means deletion, and anything else, including an import's
            // numeric mode, is a file import, so this layout never yields ImportacaoQuery.
            if (EhNovoFormatoParametros(args))
            {
                Dictionary<string, eTipoOperacao> operacoes = new Dictionary<string, eTipoOperacao>()
                {
                    {"importar-arquivo",eTipoOperacao.ImportacaoArquivo },
                    {"importar-query",eTipoOperacao.ImportacaoQuery },
                    {"excluir",eTipoOperacao.Exclusao },
                };
                // Trimmed and lower-cased, so ' Excluir ' matches excluir.
                var comando = args[0].Trim().ToLower();

                if (operacoes.ContainsKey(comando))
                {
                    return operacoes[comando];
                }
                else
                    throw new Exception($"Comando '{args[0]}' não reconhecido");
            }
            else
                return args[0].Trim() == "excluir" ? eTipoOperacao.Exclusao : eTipoOperacao.ImportacaoArquivo;
        }

        public static ParametrosImportarArquivo GetParametrosImportacaoArquivo(string[] args)
        {
            if (args == null || args.Length == 0)
                throw new ArgumentException("Argumentos obrigatórios");

            if (EhNovoFormatoParametros(args))
            {
                var comandoOpcoes = GetComandoOpcoes(args);
                if (comandoOpcoes.comando != "importar-arquivo") throw new ArgumentException("Comando inválido");
                // banco is mandatory: a missing key throws KeyNotFoundException, and a key with no
                // value makes First throw. The apagar, cloud and adiciona-data-existente options
                // are flags that are true when present, even without a value.
                var bancoDados = comandoOpcoes.opcoes["banco"].First();
                var fonteDados = comandoOpcoes.opcoes.ContainsKey("vendas") ? comandoOpcoes.opcoes["vendas"].FirstOrDefault() : "";
                var arquivoLog = comandoOpcoes.opcoes.ContainsKey("arquivo-log") ? comandoOpcoes.opcoes["arquivo-log"].FirstOrDefault() : "";
                var emailLog = comandoOpcoes.opcoes.ContainsKey("email-log") ? comandoOpcoes.opcoes["email-log"].FirstOrDefault() : "";
                return new ParametrosImportarArquivo(bancoDados, fonteDados,
                    comandoOpcoes.opcoes.ContainsKey("apagar"),
                    comandoOpcoes.opcoes.ContainsKey("cloud"),
                    arquivoLog, emailLog,
                    comandoOpcoes.opcoes.ContainsKey("adiciona-data-existente"));
            }
            else
            {
                // In the positional layout, args[0] is a mode where 2 means delete before import,
                // args[1] is the database, args[2] the sales source, args[3] the log file and
                // args[4] an optional e-mail. -cloud may appear anywhere and in any case. Fewer
                // than four arguments throw IndexOutOfRangeException.
                var fonteDados = args[2];
                var caminhoBanco = args[1];
                var apagarAntes = Convert.ToInt32(args[0]) == 2;
                var enviarParaNuvem = args.Select(x => x.ToLower()).Contains("-cloud");
                var arquivoLog = args[3];
                var emailLog = args.Length > 4 ? args[4] : "";
                return new ParametrosImportarArquivo(caminhoBanco, fonteDados, apagarAntes, enviarParaNuvem, arquivoLog, emailLog, false);
            }
        }

        public static ParametrosImportarQuery GetParametrosImportacaoQuery(string[] args)
        {
            if (args == null || args.Length == 0)
                throw new ArgumentException("Argumentos obrigatórios");

            if (EhNovoFormatoParametros(args))
            {
                var comandoOpcoes = GetComandoOpcoes(args);
                if (comandoOpcoes.comando != "importar-query") throw new ArgumentException("Comando inválido");
                var bancoDados = comandoOpcoes.opcoes["banco"].First();
                var string_conexao = comandoOpcoes.opcoes.ContainsKey("string-conexao") ? comandoOpcoes.opcoes["string-conexao"].FirstOrDefault() : "";
                var query = comandoOpcoes.opcoes.ContainsKey("query") ? comandoOpcoes.opcoes["query"].FirstOrDefault() : "";
                var tipoBanco = comandoOpcoes.opcoes.ContainsKey("tipo-banco") ? comandoOpcoes.opcoes["tipo-banco"].FirstOrDefault() : "";
                var arquivoLog = comandoOpcoes.opcoes.ContainsKey("arquivo-log") ? comandoOpcoes.opcoes["arquivo-log"].FirstOrDefault() : "";
                var emailLog = comandoOpcoes.opcoes.ContainsKey("email-log") ? comandoOpcoes.opcoes["email-log"].FirstOrDefault() : "";
                if (string.IsNullOrWhiteSpace(bancoDados)) throw new ArgumentException("Banco de dados obrigatório");
                if (string.IsNullOrWhiteSpace(string_conexao)) throw new ArgumentException("String de conexão obrigatória");
                if (string.IsNullOrWhiteSpace(query)) throw new ArgumentException("Query obrigatória");
                if (string.IsNullOrWhiteSpace(tipoBanco)) throw new ArgumentException("Tipo de banco obrigatório");
                // tipo-banco must be numeric, or Convert.ToInt32 throws FormatException. The cast
                // accepts any integer, even one that no eTipoDatabase member defines.
                return new ParametrosImportarQuery(bancoDados, string_conexao, query, (eTipoDatabase)Convert.ToInt32(tipoBanco),
                    comandoOpcoes.opcoes.ContainsKey("apagar"),
                    comandoOpcoes.opcoes.ContainsKey("cloud"),
                    arquivoLog, emailLog,
                    comandoOpcoes.opcoes.ContainsKey("adiciona-data-existente"));
            }
            else
                throw new Exception("Formato incorreto dos parâmetros");
        }

        public static ParametrosExcluir GetParametrosExclusao(string[] args)
        {
            if (args == null || args.Length == 0)
                throw new ArgumentException("Argumentos obrigatórios");

            if (EhNovoFormatoParametros(args))
            {
                var comandoOpcoes = GetComandoOpcoes(args);
                if (comandoOpcoes.comando != "excluir") throw new ArgumentException("Comando inválido");
                var opcoes = comandoOpcoes.opcoes;
                string bancoDados = opcoes["banco"].First();
                // An absent date becomes DateTime.MinValue, which ExcluirVendasAsync later rejects
                // as invalid.
                DateTime dataInicial = opcoes.ContainsKey("data-inicial") ? opcoes["data-inicial"].First().GetDataFromString() : DateTime.MinValue;
                DateTime dataFinal = opcoes.ContainsKey("data-final") ? opcoes["data-final"].First().GetDataFromString() : DateTime.MinValue;
                var arquivoLog = comandoOpcoes.opcoes.ContainsKey("arquivo-log") ? comandoOpcoes.opcoes["arquivo-log"].FirstOrDefault() : "";
                var emailLog = comandoOpcoes.opcoes.ContainsKey("email-log") ? comandoOpcoes.opcoes["email-log"].FirstOrDefault() : "";
                return new ParametrosExcluir(bancoDados, dataInicial, dataFinal, arquivoLog, emailLog);
            }
            else
            {
                // Positional deletion reads args[1] as the database, args[2] and args[3] as the
                // start and end dates, and args[4] as a required e-mail. This layout takes no log
                // file.
                var bancoDados = args[1];
                var dataInicial = args[2].GetDataFromString();
                var dataFinal = args[3].GetDataFromString();
                var emailLog = args[4];
                return new ParametrosExcluir(bancoDados, dataInicial, dataFinal, "", emailLog);
            }
        }
        #endregion

        #region Métodos privados
        private static bool EhNovoFormatoParametros(string[] args)
        {
            // Only an exact '-banco' token counts, with case ignored, so a token such as
            // '-banco=x' does not switch layouts.
            return args.Any(x => x.Equals("-banco", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Each token starting with '-' opens an option named without the dash, and later tokens
        /// are added to it until the next option. For example, [importar-arquivo, -banco, x.db,
        /// -cloud, -vendas, v.csv] gives command importar-arquivo with banco=[x.db], cloud=[],
        /// vendas=[v.csv]. A repeated option makes Dictionary.Add throw ArgumentException. A value
        /// before any option throws KeyNotFoundException, because the empty key was never added.
        /// </summary>
        private static (string comando, Dictionary<string, List<string>> opcoes) GetComandoOpcoes(string[] args)
        {
            if (args == null || args.Length == 0)
                throw new ArgumentException("Parâmetros obrigatórios");

            var comando = args[0].Trim().ToLower();
            var opcoes = new Dictionary<string, List<string>>();
            var opcao = "";
            for (int i = 1; i < args.Length; i++)
            {
                var parametro = args[i].Trim();

                if (parametro.StartsWith("-", StringComparison.OrdinalIgnoreCase))
                {
                    opcao = parametro.Substring(1);
                    opcoes.Add(opcao, new List<string>());
                }
                else
                    opcoes[opcao].Add(parametro);
            }
            return (comando, opcoes);
        }

        #endregion
    }
}
