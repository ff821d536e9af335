/*
 * Three immutable parameter holders, one for each command-line command. Each constructor assigns
 * its arguments to get-only properties and checks nothing, so nulls, blank paths and reversed date
 * ranges pass through unchanged. The two import variants share Banco, Apagar, Cloud, the log
 * targets and AdicionaDataExistente. The query variant adds a connection string, a query file and
 * a database type. The deletion variant takes a date range instead of a source.
 */
using System;

namespace Cyreren.Integrador.Model
{
    /// <summary>
    /// Command-line parameters of "importar-arquivo" (and of the old positional format).
    /// </summary>
    public class ParametrosImportarArquivo
    {
        public string Banco { get; }
        public string ArquivoVendas { get; }
        public bool Apagar { get; }
        public bool Cloud { get; }
        public string ArquivoLog { get; }
        public string EmailLog { get; }
        public bool AdicionaDataExistente { get; }

        /// <summary>
        /// The arguments are positional, and apagar, cloud and adicionaDataExistente are all bool,
        /// so a call site that swaps them still compiles.
        /// </summary>
        public ParametrosImportarArquivo(string banco, string arquivoVendas, bool apagar, bool cloud, string arquivoLog, string emailLog, bool adicionaDataExistente)
        {
            Banco = banco;
            ArquivoVendas = arquivoVendas;
            Apagar = apagar;
            Cloud = cloud;
            ArquivoLog = arquivoLog;
            EmailLog = emailLog;
            AdicionaDataExistente = adicionaDataExistente;
        }
    }

    /// <summary>
    /// Command-line parameters of "importar-query".
    /// </summary>
    public class ParametrosImportarQuery
    {
        public string Banco { get; }
        public string StringConexao { get; }
        public string ArquivoQuery { get; }
        public eTipoDatabase TipoBanco { get; }
        public bool Apagar { get; }
        public bool Cloud { get; }
        public string ArquivoLog { get; }
        public string EmailLog { get; }
        public bool AdicionaDataExistente { get; }

        /// <summary>
        /// Takes nine arguments with no defaults; stringConexao and arquivoQuery are stored as
        /// given, with no check that the connection works or that the file exists.
        /// </summary>
        public ParametrosImportarQuery(string banco, string stringConexao, string arquivoQuery, eTipoDatabase tipoBanco, bool apagar, bool cloud, string arquivoLog, string emailLog, bool adicionaDataExistente)
        {
            Banco = banco;
            StringConexao = stringConexao;
            ArquivoQuery = arquivoQuery;
            TipoBanco = tipoBanco;
            Apagar = apagar;
            Cloud = cloud;
            ArquivoLog = arquivoLog;
            EmailLog = emailLog;
            AdicionaDataExistente = adicionaDataExistente;
        }
    }

    /// <summary>
    /// Command-line parameters of "excluir".
    /// </summary>
    public class ParametrosExcluir
    {
        public string Banco { get; }
        public DateTime DataInicial { get; }
        public DateTime DataFinal { get; }
        public string ArquivoLog { get; }
        public string EmailLog { get; }

        /// <summary>
        /// Nothing checks that dataInicial precedes dataFinal; the pair is stored exactly as
        /// passed.
        /// </summary>
        public ParametrosExcluir(string banco, DateTime dataInicial, DateTime dataFinal, string arquivoLog, string emailLog)
        {
            Banco = banco;
            DataInicial = dataInicial;
            DataFinal = dataFinal;
            ArquivoLog = arquivoLog;
            EmailLog = emailLog;
        }
    }
}
