/*
 * Builds a throwaway SQLite sales database for the tests. Cria creates a uniquely named file in
 * the temp folder and runs the schema script stored beside the test binaries, together with seed
 * rows for every lookup table. Unless an empty file is asked for, it then inserts the sales and
 * their lines through parameterized commands. It returns only the path: the connection is disposed
 * when Cria returns, so callers open the file themselves. Each call makes a new file, so tests
 * never share data.
 */
using System.Data.SQLite;

namespace ValraRen.VirtualDatabase.Tests;

/// <summary>
/// A small sales file made with the Integrador's own schema script: three sales, four lines,
/// three clients (two of them one network), two states. Emissao is written as a date-time and
/// Quantidade as REAL, the way the Integrador writes them.
/// </summary>
internal static class BancoVendas
{
    /// <summary>
    /// Passing false leaves Venda and VendaProduto empty while every lookup table is still filled,
    /// which is the case the empty-database test needs.
    /// </summary>
    public static string Cria(bool comVendas = true)
    {
        // The "N" format gives 32 hex digits without hyphens, so tests running in parallel each
        // get their own file.
        var caminho = Path.Combine(Path.GetTempPath(), $"vdb-{Guid.NewGuid():N}.db");
        using var conexao = new SQLiteConnection($"Data Source={caminho}");
        conexao.Open();

        // The schema script must be copied to the output folder, or ReadAllText throws. The seed
        // rows are appended to the script so that a single command runs the whole batch.
        var sql = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "BancoVendas.sql")) + """
            INSERT INTO Estado VALUES (1, 'SP'), (2, 'RJ');
            INSERT INTO Cidade VALUES (1, 'Campinas', 1), (2, 'Niteroi', 2);
            INSERT INTO Cliente (ID, Nome, CnpjInicio, CnpjTotal, CidadeID) VALUES (1, 'Alfa', '11111111', '111111110001', 1), (2, 'Alfa Rio', '11111111', '111111110002', 2), (3, 'Beta', '22222222', '222222220001', 2);
            INSERT INTO Grupo VALUES (1, 'G'); INSERT INTO Linha VALUES (1, 'L'); INSERT INTO Marca VALUES (1, 'M'); INSERT INTO Subgrupo VALUES (1, 'S');
            INSERT INTO Produto (ID, Nome, GrupoID, LinhaID, MarcaID, SubgrupoID) VALUES (1, 'P1', 1, 1, 1, 1), (2, 'P2', 1, 1, 1, 1);
            INSERT INTO Filial VALUES (1, 'F'); INSERT INTO Regiao VALUES (1, 'R'); INSERT INTO Gerente VALUES (1, 'G');
            INSERT INTO Representante VALUES (1, 'R'); INSERT INTO Canal VALUES (1, 'C'); INSERT INTO Segmento VALUES (1, 'S'); INSERT INTO Coringa VALUES (1, 'C');
            """;
        using (var comando = new SQLiteCommand(sql, conexao))
            comando.ExecuteNonQuery();

        // Returns after the lookups, before any sale exists.
        if (!comVendas)
            return caminho;

        // Sale 3 holds only a negative line, so it is a return.
        foreach (var (id, cliente, emissao) in new[] { (1, 1, new DateTime(2024, 1, 10)), (2, 2, new DateTime(2024, 2, 15)), (3, 3, new DateTime(2024, 3, 20)) })
            Executa(conexao, "INSERT INTO Venda VALUES (@id, 1, 1, 1, 1, 1, 1, @cliente, 1, @emissao, @nota, NULL, NULL, NULL, NULL, NULL)",
                ("@id", id), ("@cliente", cliente), ("@emissao", emissao), ("@nota", $"NF{id}"));
        foreach (var (id, venda, produto, quantidade, valor) in new[] { (1, 1, 1, 1.5, 10.0), (2, 1, 2, 2.0, 20.0), (3, 2, 1, 3.0, 30.0), (4, 3, 2, -1.0, -5.0) })
            Executa(conexao, "INSERT INTO VendaProduto VALUES (@id, @venda, @produto, @quantidade, 0, 0, 0, @valor, 1, 0, 0, 0, 0, 0)",
                ("@id", id), ("@venda", venda), ("@produto", produto), ("@quantidade", quantidade), ("@valor", valor));
        return caminho;
    }

    /// <summary>
    /// Binds each name/value pair with AddWithValue, so the parameter type follows the CLR value:
    /// DateTime for the emission dates and double for quantities and values.
    /// </summary>
    private static void Executa(SQLiteConnection conexao, string sql, params (string nome, object valor)[] parametros)
    {
        using var comando = new SQLiteCommand(sql, conexao);
        foreach (var (nome, valor) in parametros)
            comando.Parameters.AddWithValue(nome, valor);
        comando.ExecuteNonQuery();
    }
}
