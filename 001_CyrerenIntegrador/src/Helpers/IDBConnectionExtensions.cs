/*
 * Dapper helpers for running SQL on an IDbConnection. The two ExecuteTransactionAsync overloads
 * own the connection's open/close cycle: they open it, run the statement inside a transaction,
 * commit, and close it in finally even on failure. OptimizeDatabase leaves opening to Dapper, runs
 * REINDEX and VACUUM without a transaction, and logs its progress.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using Serilog;

namespace Cyreren.Integrador.Helpers
{
    public static class IDBConnectionExtensions
    {
        public static async Task ExecuteTransactionAsync(this IDbConnection connection, string sql)
        {
            try
            {
                connection.Open();
                using (IDbTransaction tr = connection.BeginTransaction())
                {
                    // If the statement throws, Commit is skipped and the transaction is disposed
                    // uncommitted before the connection closes.
                    await connection.ExecuteAsync(sql, transaction: tr);
                    tr.Commit();
                }
            }
            finally
            {
                connection.Close();
            }
        }

        public static async Task ExecuteTransactionAsync(this IDbConnection connection, string sql, object param)
        {
            try
            {
                connection.Open();
                using (IDbTransaction tr = connection.BeginTransaction())
                {
                    await connection.ExecuteAsync(sql, param, tr);
                    tr.Commit();
                }
            }
            finally
            {
                connection.Close();
            }
        }

        public static async Task OptimizeDatabase(this IDbConnection connection)
        {            
            Log.Information("[Otimizar banco de dados]: Iniciando...");

            try
            {             
                var sql = @"
                    REINDEX;
                    VACUUM;";

                await connection.ExecuteAsync(sql);

                Log.Information("[Otimizar banco de dados]: Finalizado");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Otimizar banco de dados]: Erro");
                // Rethrows after logging, keeping the original stack trace, so callers still see
                // the failure.
                throw;
            }
        }
    }
}
