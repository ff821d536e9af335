/*
 * Runs a SQL query read from a file against one of several database providers and streams the
 * result as string arrays. GetValues first calls GetNumeroColunas, which opens its own connection
 * and executes the query once, only to check that it returns a row and to read its column count.
 * GetValues then opens a second connection and runs the query again. It yields a header row of
 * column names followed by one array per record. GetConnection maps the eTipoDatabase value to the
 * matching ADO.NET connection class.
 */
using FirebirdSql.Data.FirebirdClient;
using MySql.Data.MySqlClient;
using Npgsql;
using Oracle.ManagedDataAccess.Client;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Data.SQLite;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;

namespace Cyreren.Integrador.Model.FonteDados
{
    public class Query : FonteDados
    {
        /// <summary>
        /// DbCommand.CommandTimeout is measured in seconds, so this value allows 90000 seconds.
        /// </summary>
        private const int TIMEOUT_SECONDS = 90000;
        private string _stringDeConexao;
        private string _caminhoQuery;
        private eTipoDatabase _tipoBanco;

        public override string Caminho
        {
            get { return _caminhoQuery; }
        }

        public override bool ColunasTemTamanhoFixo
        {
            get
            {
                return false;
            }
        }

        public Query(string stringDeConexao, string caminhoQuery, eTipoDatabase tipoBanco)
        {
            this._stringDeConexao = stringDeConexao;
            this._caminhoQuery = caminhoQuery;
            this._tipoBanco = tipoBanco;
        }

        /// <summary>
        /// Because this is an iterator, nothing runs until the caller enumerates. The connection,
        /// command and reader stay open until enumeration ends or the enumerator is disposed.
        /// </summary>
        public override IEnumerable<string[]> GetValues(LayoutImportacao layout)
        {
            int numeroColunas = this.GetNumeroColunas();
            int counter = 0;

            using (DbConnection cnConnection = GetConnection(this._tipoBanco, this._stringDeConexao))
            {
                cnConnection.Open();

                using (DbCommand cmdCommand = cnConnection.CreateCommand())
                {
                    // The query file is read as Latin-1 on every call, so edits to it take effect
                    // on the next run.
                    cmdCommand.CommandText = File.ReadAllText(_caminhoQuery, Encoding.GetEncoding("ISO-8859-1"));
                    cmdCommand.Connection = cnConnection;
                    cmdCommand.CommandTimeout = TIMEOUT_SECONDS;

                    using DbDataReader dr = cmdCommand.ExecuteReader();

                    string[] colNames = Enumerable.Range(0, dr.FieldCount).Select(dr.GetName).ToArray();

                    // The first array yielded holds column names rather than data, so callers must
                    // treat it as a header.
                    yield return colNames;

                    while (dr.Read())
                    {
                        counter++;

                        string[] arr = new string[numeroColunas];

                        // Loops over dr.FieldCount, which matches numeroColunas as long as both
                        // executions of the query return the same columns.
                        for (int i = 0; i < dr.FieldCount; i++)
                        {
                            // DBNull converts to an empty string. Line breaks become spaces so a
                            // value never spans lines: "Rua A\r\nSala 2" becomes "Rua A  Sala 2".
                            arr[i] = dr[i].ToString().Replace("\n", " ").Replace("\r", " ").Trim();
                        }

                        yield return arr;
                    }
                }
            }
        }

        /// <summary>
        /// Creates the connection without opening it, and the caller owns and disposes it. DB2 and
        /// any value not listed raise an exception.
        /// </summary>
        private static DbConnection GetConnection(eTipoDatabase databaseType, string connectionString)
        {
            DbConnection connection;

            switch (databaseType)
            {
                case eTipoDatabase.SQLServer:
                    connection = new SqlConnection(connectionString);
                    break;
                case eTipoDatabase.Sqlite:
                    connection = new SQLiteConnection(connectionString);
                    break;
                case eTipoDatabase.Firebird:
                    connection = new FbConnection(connectionString);
                    break;
                case eTipoDatabase.Oracle:
                    connection = new OracleConnection(connectionString);
                    break;
                case eTipoDatabase.MySql:
                    connection = new MySqlConnection(connectionString);
                    break;
                case eTipoDatabase.Access:
                    connection = new OleDbConnection(connectionString);
                    break;
                case eTipoDatabase.DB2:
                    throw new Exception("The IBM DB2 database is no longer supported.");
                case eTipoDatabase.PostgreSql:
                    connection = new NpgsqlConnection(connectionString);
                    break;
                case eTipoDatabase.ODBC:
                    connection = new OdbcConnection(connectionString);
                    break;
                default:
                    throw new Exception("Unspecified database type.");
            }

            return connection;
        }

        public override int GetNumeroColunas()
        {
            using (DbConnection cnConnection = GetConnection(this._tipoBanco, this._stringDeConexao))
            {
                cnConnection.Open();

                using (DbCommand cmdCommand = cnConnection.CreateCommand())
                {
                    cmdCommand.CommandText = File.ReadAllText(_caminhoQuery, Encoding.GetEncoding("ISO-8859-1"));
                    cmdCommand.Connection = cnConnection;
                    cmdCommand.CommandTimeout = TIMEOUT_SECONDS;

                    using DbDataReader dr = cmdCommand.ExecuteReader();

                    // A query that returns no rows fails here, so GetValues yields nothing, not
                    // even the header, for an empty result.
                    if (!dr.Read())
                    {
                        throw new Exception("Query sem resultados");
                    }

                    return dr.FieldCount;
                }
            }
        }
    }
}
