/*
 * Wraps one SQLite connection held in a field and runs SQL through it as non-queries, prepared
 * parameter batches, readers and scalar queries. Each execution helper opens the shared connection
 * only if it is not already open and leaves it open afterward, so it stays open until
 * FecharConexao or Dispose closes it. A transaction begun with IniciarTransacao is kept in a
 * field, so ComitarTransacao or RollbackTransacao must follow it on the same instance. The
 * constructors either build the connection from a file path or hand off to CarregaBanco, which
 * chooses its behaviour by access type.
 */
using SQLiteWrapper.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Threading.Tasks;
using SQLiteWrapper.Model;

namespace SQLiteWrapper
{
    public class ConexaoSQLite
    {
        public IDbConnection GetConexao()
        {
            return _conexao;
        }

        /// <summary>
        /// Set by the path-only constructor and by the disk branch of CarregaBanco; the in-memory
        /// branch never assigns it.
        /// </summary>
        public string StringConexao { get; private set; }
        /// <summary>
        /// Assigned only by IniciarTransacao, so committing or rolling back before that call
        /// dereferences null.
        /// </summary>
        private IDbTransaction _transacao;
        private IDbConnection _conexao;
        private const int VERSAO_ESPERADA_BANCO = 5;
        private const int REGISTROS_BANCO_DEMONSTRACAO = 21094;
        /// <summary>
        /// Builds "Data Source=&lt;path&gt;;", so "dados.db" gives "Data Source=dados.db;", and
        /// creates the connection without opening it; the first helper call opens it.
        /// </summary>
        public ConexaoSQLite(string caminhoBanco)
        {
            string stringConexao = $"Data Source={caminhoBanco};";
            this._conexao = new SQLiteConnection(stringConexao);
            this.StringConexao = stringConexao;
        }

        /// <summary>
        /// Same as the three-argument overload with eTipoAcesso.Disco.
        /// </summary>
        public ConexaoSQLite(string caminhoBanco, string chaveLicenca)
        {
            CarregaBanco(caminhoBanco, chaveLicenca, eTipoAcesso.Disco);
        }

        public ConexaoSQLite(string caminhoBanco, string chaveLicenca, eTipoAcesso tipoAcesso)
        {
            CarregaBanco(caminhoBanco, chaveLicenca, tipoAcesso);
        }

        /// <summary>
        /// In memory mode the kept connection is already open when this returns; in disk mode it is
        /// created closed and is opened by AbrirConexao or by the first helper call.
        /// </summary>
        public void CarregaBanco(string caminhoBanco, string chaveLicenca, eTipoAcesso tipoAcesso)
        {
            if (tipoAcesso == eTipoAcesso.Memoria)
            {
                var stringConexao = "";

                var conexaoM = new SQLiteConnection(stringConexao);

                conexaoM.Open();
                this._conexao = new SQLiteConnection(stringConexao);
                this._conexao.Open();

                conexaoM.Close();
            }
            else
            {
                StringConexao = "";
                this._conexao = new SQLiteConnection(StringConexao);
            }
        }

        public void Dispose()
        {
            this.FecharConexao();
            this._conexao.Dispose();
            GC.SuppressFinalize(this);
        }
        public void AbrirConexao()
        {
            this._conexao.Open();
        }
        public void FecharConexao()
        {
            this._conexao.Close();
        }
        /// <summary>
        /// BeginTransaction needs an open connection, so AbrirConexao or another helper call must
        /// come first.
        /// </summary>
        public void IniciarTransacao()
        {
            this._transacao = this._conexao.BeginTransaction();
        }
        public void ComitarTransacao()
        {
            this._transacao.Commit();
        }
        public void RollbackTransacao()
        {
            this._transacao.Rollback();
        }

        /// <summary>
        /// Passes a timeout of 0, which by the ADO.NET convention means no time limit.
        /// </summary>
        public void ExecutarComando(string strComando)
        {
            ExecutarComando(strComando, 0);
        }

        public void ExecutarComando(string strComando, int TempoMaximoResposta)
        {
            using (IDbCommand comando = this._conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                comando.CommandTimeout = TempoMaximoResposta;
                if (this._conexao.State != ConnectionState.Open)
                    this._conexao.Open();
                comando.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// The caller's parameter objects are added to this command as they are, so their names
        /// must match the placeholders in strComando.
        /// </summary>
        public void ExecutarComando(string strComando, IDbDataParameter[] parametros)
        {
            using (IDbCommand comando = this._conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                comando.CommandType = CommandType.Text;

                foreach (var item in parametros)
                {
                    comando.Parameters.Add(item);
                }
                if (this._conexao.State != ConnectionState.Open)
                    this._conexao.Open();
                comando.Prepare();
                comando.ExecuteNonQuery();
            }
        }

        public void ExecutarComandoLote(string strComando, List<IDbDataParameter[]> parametros)
        {
            using (IDbCommand comando = this._conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                comando.CommandType = CommandType.Text;

                // Only the first row's names define the command's parameters; every later row must
                // use those same names, and its values are copied in by name before each
                // execution.
                var parametrosPrimeiraLinha = parametros[0];
                foreach (var item in parametrosPrimeiraLinha)
                {
                    var parametroComando = comando.CreateParameter();
                    parametroComando.ParameterName = item.ParameterName;
                    comando.Parameters.Add(parametroComando);
                }
                if (this._conexao.State != ConnectionState.Open)
                    this._conexao.Open();
                comando.Prepare();
                using (var transacao = this._conexao.BeginTransaction())
                {
                    foreach (var item in parametros)
                    {
                        foreach (var parametro in item)
                        {
                            ((IDataParameter)comando.Parameters[parametro.ParameterName]).Value = parametro.Value;
                        }
                        comando.ExecuteNonQuery();
                    }
                    transacao.Commit();
                }
            }
        }

        /// <summary>
        /// Returns the live reader and leaves the connection open, so the caller must finish and
        /// dispose the reader.
        /// </summary>
        public IDataReader RetornarLeitor(string strComando)
        {
            if (this._conexao.State != ConnectionState.Open)
                this._conexao.Open();
            using (IDbCommand comando = this._conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                return comando.ExecuteReader();
            }
        }

        public IDataReader RetornarLeitor(string strComando, IDbDataParameter[] parametros)
        {
            if (this._conexao.State != ConnectionState.Open)
                this._conexao.Open();
            using (IDbCommand comando = this._conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                foreach (var item in parametros)
                {
                    comando.Parameters.Add(item);
                }
                return comando.ExecuteReader();
            }
        }

        /// <summary>
        /// The connection is opened synchronously on the calling thread; only command creation and
        /// ExecuteReader run on a thread-pool thread through Task.Run.
        /// </summary>
        public async Task<IDataReader> RetornarLeitorAsync(string strComando)
        {
            if (this._conexao.State != ConnectionState.Open)
                this._conexao.Open();
            return await System.Threading.Tasks.Task.Run(() =>
            {
                using (IDbCommand comando = this._conexao.CreateCommand())
                {
                    comando.CommandText = strComando;
                    return comando.ExecuteReader();
                }
            });
        }

        /// <summary>
        /// ExecuteScalar gives the first column of the first row, or null when the query returns no
        /// rows.
        /// </summary>
        public object RetornarValor(string strComando)
        {
            if (this._conexao.State != ConnectionState.Open)
                this._conexao.Open();
            using (IDbCommand comando = this._conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                return comando.ExecuteScalar();
            }
        }

        public object RetornarValor(string strComando, IDbDataParameter[] parametros)
        {
            if (this._conexao.State != ConnectionState.Open)
                this._conexao.Open();
            using (IDbCommand comando = this._conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                foreach (var item in parametros)
                {
                    comando.Parameters.Add(item);
                }
                return comando.ExecuteScalar();
            }
        }

    }
}
