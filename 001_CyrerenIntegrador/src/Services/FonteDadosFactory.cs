/*
 * Turns command-line arguments into a data source. The operation type chooses between a sales file
 * and a SQL query file run against a connection string. For a sales file, the extension picks the
 * TXT, Excel or CSV reader. Inputs are checked before any source is built, and unsupported
 * operations or formats throw.
 */
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Model.FonteDados;
using System;
using System.IO;

namespace Cyreren.Integrador.Services
{
    public static class FonteDadosFactory
    {
        public static FonteDados GetFonteDadosFromParametros(string[] args)
        {
            if (args == null || args.Length == 0)
            {
                throw new ArgumentNullException(nameof(args));
            }
            // ParametersServices reads the same args again for the chosen branch, so args must
            // carry both the operation type and that branch's parameters.
            var tipoOperacao = ParametersServices.GetTipoOperacao(args);
            switch (tipoOperacao)
            {
                case eTipoOperacao.ImportacaoArquivo:
                    var parametrosImportacao = ParametersServices.GetParametrosImportacaoArquivo(args);
                    var arquivoVendas = parametrosImportacao.ArquivoVendas;
                    return GetFonteDadosFromArquivo(arquivoVendas);

                case eTipoOperacao.ImportacaoQuery:
                    var parametrosImportarQuery = ParametersServices.GetParametrosImportacaoQuery(args);
                    return GetFonteDadosFromQuery(parametrosImportarQuery.StringConexao, parametrosImportarQuery.ArquivoQuery, parametrosImportarQuery.TipoBanco);

                default:
                    throw new Exception("Tipo de operação não suportada");
            }
        }

        public static FonteDados GetFonteDadosFromArquivo(string arquivo)
        {
            if (string.IsNullOrWhiteSpace(arquivo))
            {
                throw new ArgumentException("Arquivo inválido");
            }

            if (!File.Exists(arquivo))
            {
                throw new ArgumentException("Arquivo não existe");
            }

            // Uppercasing makes the match case-insensitive: 'vendas.Xlsx' becomes '.XLSX' and goes
            // to Excel. A file without an extension gives an empty string and throws.
            string ext = Path.GetExtension(arquivo).ToUpper();
            switch (ext)
            {
                case ".TXT":
                    return new TXT(arquivo);
                case ".XLS":
                    return new Excel(arquivo);
                case ".XLSX":
                    return new Excel(arquivo);
                case ".CSV":
                    return new CSV(arquivo);
                default:
                    throw new Exception("Formato de arquivo não suportado");
            }
        }

        /// <summary>
        /// The checks run in this order: blank connection string, blank path, missing file, then a
        /// non-.sql extension ('consulta.SQL' passes). The connection itself is not opened here.
        /// </summary>
        public static FonteDados GetFonteDadosFromQuery(string stringConexao, string caminhoQuery, eTipoDatabase tipoDatabase)
        {
            if (string.IsNullOrWhiteSpace(stringConexao))
            {
                throw new ArgumentNullException(nameof(stringConexao), "String de conexão obrigatória");
            }
            if (string.IsNullOrWhiteSpace(caminhoQuery))
            {
                throw new ArgumentNullException(nameof(caminhoQuery), "Arquivo de query obrigatório");
            }
            if (!File.Exists(caminhoQuery))
            {
                throw new ArgumentException($"Arquivo de query não encontrado em {caminhoQuery}");
            }
            if (!Path.GetExtension(caminhoQuery).ToUpper().Equals(".SQL"))
            {
                throw new ArgumentException("Arquivo deve ter extensão SQL");
            }
            return new Query(stringConexao, caminhoQuery, tipoDatabase);
        }
    }
}
