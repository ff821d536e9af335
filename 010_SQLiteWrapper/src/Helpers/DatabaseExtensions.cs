/*
 * Extension methods on any IDbConnection that run non-queries, prepared batches, readers and
 * scalar queries, matching the instance methods of ConexaoSQLite. Each method opens the connection
 * only when it is not already open and never closes it, so the caller keeps ownership of closing
 * and disposing it. Commands are created and disposed per call, and only the batch method opens a
 * transaction of its own.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

namespace SQLiteWrapper.Helpers
{
    public static class DatabaseExtensions
    {
        /// <summary>
        /// Uses a timeout of 0, which under the ADO.NET convention means the command may run
        /// without a time limit.
        /// </summary>
        public static void ExecutarComando(this IDbConnection conexao, string strComando)
        {
            ExecutarComando(conexao, strComando, 0);
        }

        public static void ExecutarComando(this IDbConnection conexao, string strComando, int TempoMaximoResposta)
        {
            using (IDbCommand comando = conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                comando.CommandTimeout = TempoMaximoResposta;
                if (conexao.State != ConnectionState.Open)
                    conexao.Open();
                comando.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// The caller's parameter objects are attached directly to this command; Prepare is called
        /// only after the connection has been confirmed open.
        /// </summary>
        public static void ExecutarComando(this IDbConnection conexao, string strComando, IDbDataParameter[] parametros)
        {
            using (IDbCommand comando = conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                comando.CommandType = CommandType.Text;

                foreach (var item in parametros)
                {
                    comando.Parameters.Add(item);
                }
                if (conexao.State != ConnectionState.Open)
                    conexao.Open();
                comando.Prepare();
                comando.ExecuteNonQuery();
            }
        }

        public static void ExecutarComandoLote(this IDbConnection conexao, string strComando, List<IDbDataParameter[]> parametros)
        {
            using (IDbCommand comando = conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                comando.CommandType = CommandType.Text;

                // The first row's parameter names form the command's parameter set. Each later
                // row's values are then copied in by name, so every row must use those names.
                var parametrosPrimeiraLinha = parametros[0];
                foreach (var item in parametrosPrimeiraLinha)
                {
                    var parametroComando = comando.CreateParameter();
                    parametroComando.ParameterName = item.ParameterName;
                    comando.Parameters.Add(parametroComando);
                }
                if (conexao.State != ConnectionState.Open)
                    conexao.Open();
                comando.Prepare();
                using (var transacao = conexao.BeginTransaction())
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
        /// The reader is returned while the connection stays open, so the caller must read it and
        /// dispose it.
        /// </summary>
        public static IDataReader RetornarLeitor(this IDbConnection conexao, string strComando)
        {
            if (conexao.State != ConnectionState.Open)
                conexao.Open();
            using (IDbCommand comando = conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                return comando.ExecuteReader();
            }
        }

        public static IDataReader RetornarLeitor(this IDbConnection conexao, string strComando, IDbDataParameter[] parametros)
        {
            if (conexao.State != ConnectionState.Open)
                conexao.Open();
            using (IDbCommand comando = conexao.CreateCommand())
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
        /// Opens the connection on the calling thread; command creation and ExecuteReader then run
        /// on a thread-pool thread.
        /// </summary>
        public static async Task<IDataReader> RetornarLeitorAsync(this IDbConnection conexao, string strComando)
        {
            if (conexao.State != ConnectionState.Open)
                conexao.Open();
            return await System.Threading.Tasks.Task.Run(() =>
            {
                using (IDbCommand comando = conexao.CreateCommand())
                {
                    comando.CommandText = strComando;
                    return comando.ExecuteReader();
                }
            });
        }

        /// <summary>
        /// ExecuteScalar returns the first column of the first row, or null when the result has no
        /// rows.
        /// </summary>
        public static object RetornarValor(this IDbConnection conexao, string strComando)
        {
            if (conexao.State != ConnectionState.Open)
                conexao.Open();
            using (IDbCommand comando = conexao.CreateCommand())
            {
                comando.CommandText = strComando;
                return comando.ExecuteScalar();
            }
        }

        public static object RetornarValor(this IDbConnection conexao, string strComando, IDbDataParameter[] parametros)
        {
            if (conexao.State != ConnectionState.Open)
                conexao.Open();
            using (IDbCommand comando = conexao.CreateCommand())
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
