/*
 * Exercises the SQLiteWrapper helpers on plain temporary files. GetConnectionString probes the
 * file and accepts it only once it has an X_VERSAO table. The connection extensions open a closed
 * connection before running parameterized or batch commands.
 */
using System.Data;
using System.Data.SQLite;
using SQLiteWrapper.Helpers;
using Xunit;

namespace Cyreren.Core.Tests;

public class SQLiteWrapperTests
{
    [Fact]
    public void PlainSalesDatabaseOpensWithoutPasswordAndOnlyWithX_VERSAO()
    {
        var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");
        // A plain connection with no password creates the file with a single table and no
        // X_VERSAO.
        using (var connection = new SQLiteConnection("Data Source=" + path))
        {
            connection.Open();
            using var command = new SQLiteCommand("CREATE TABLE T (A INTEGER);", connection);
            command.ExecuteNonQuery();
        }
        // No X_VERSAO table: the probe counts it as a failed connection.
        Assert.Throws<Exception>(() => DatabaseHelpers.GetConnectionString(path));

        using (var connection = new SQLiteConnection("Data Source=" + path))
        {
            connection.Open();
            using var command = new SQLiteCommand("CREATE TABLE X_VERSAO (VERSAO INTEGER); INSERT INTO X_VERSAO VALUES (5);", connection);
            command.ExecuteNonQuery();
        }
        // The hashed password does not open this plain file; the plain string is taken.
        Assert.DoesNotContain("Password", DatabaseHelpers.GetConnectionString(path, "CHAVE-TESTE"));
    }

    [Fact]
    public void ParameterizedAndBatchCommandsOpenAClosedConnection()
    {
        using var connection = new SQLiteConnection("Data Source=" + Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db"));
        // The connection was never opened; ExecutarComando opens it, and CREATE TABLE AS SELECT @a
        // leaves one row with A = 1.
        connection.ExecutarComando("CREATE TABLE T AS SELECT @a AS A;", new IDbDataParameter[] { new SQLiteParameter("@a", 1) });
        connection.Close();
        connection.ExecutarComandoLote("INSERT INTO T VALUES (@a);", new List<IDbDataParameter[]> { new IDbDataParameter[] { new SQLiteParameter("@a", 2) } });
        // 1 from the first command plus 2 from the batch gives 3.
        Assert.Equal(3L, connection.RetornarValor("SELECT SUM(A) FROM T"));
    }
}
