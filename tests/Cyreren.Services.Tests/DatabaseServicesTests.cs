using System.Data.SQLite;
using Cyreren.Services.Data;
using Xunit;

namespace Cyreren.Services.Tests;

/// <summary>
/// The checks 003 runs before it loads a database: the demonstration file (found, tampered,
/// corrupt), the customer's file (version), and the shift of the demonstration dates.
/// </summary>
public class DatabaseServicesTests : IDisposable
{
    readonly string _pasta = Directory.CreateTempSubdirectory("services-db-").FullName;

    public void Dispose()
    {
        SQLiteConnection.ClearAllPools();
        Directory.Delete(_pasta, true);
    }

    string CriaBanco(string nome, int linhasVendaProduto, int versao, params string[] emissoes)
    {
        var caminho = Path.Combine(_pasta, nome);
        using var conexao = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = caminho }.ToString());
        conexao.Open();
        using var comando = conexao.CreateCommand();
        comando.CommandText = $@"
            CREATE TABLE X_VERSAO (Versao INTEGER);
            INSERT INTO X_VERSAO VALUES ({versao});
            CREATE TABLE Venda (ID INTEGER PRIMARY KEY, Emissao DATE);
            CREATE TABLE VendaProduto (ID INTEGER PRIMARY KEY, VendaID INTEGER);
            WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < {linhasVendaProduto})
            INSERT INTO VendaProduto (ID, VendaID) SELECT i, 1 FROM n WHERE {linhasVendaProduto} > 0;";
        comando.ExecuteNonQuery();
        foreach (var emissao in emissoes)
        {
            comando.CommandText = "INSERT INTO Venda (Emissao) VALUES (@e)";
            comando.Parameters.Clear();
            comando.Parameters.AddWithValue("@e", emissao);
            comando.ExecuteNonQuery();
        }
        return caminho;
    }

    [Fact]
    public void ValidaBancoDemonstracao_EncontradoAdulteradoCorrompido()
    {
        Assert.Equal(eStatusBancoDemonstracao.Valido,
            DatabaseServices.ValidaBancoDemonstracao(CriaBanco("Demonstracao.db", 21094, 5)));

        // One row more or less than the shipped demonstration is tampering; 003 stops on it.
        var adulterado = DatabaseServices.ValidaBancoDemonstracao(CriaBanco("Adulterado.db", 21095, 5));
        Assert.Equal(eStatusBancoDemonstracao.Adulterado, adulterado);
        Assert.Equal(eStatusBancoDemonstracao.BancoVazio, adulterado);

        var corrompido = Path.Combine(_pasta, "Corrompido.db");
        File.WriteAllBytes(corrompido, Enumerable.Range(0, 4096).Select(i => (byte)(i * 7)).ToArray());
        Assert.Equal(eStatusBancoDemonstracao.BancoInvalido, DatabaseServices.ValidaBancoDemonstracao(corrompido));

        Assert.Equal(eStatusBancoDemonstracao.BancoNaoEncontrado,
            DatabaseServices.ValidaBancoDemonstracao(Path.Combine(_pasta, "nao-existe.db")));
    }

    [Fact]
    public void ValidaBancoCompleto_VersaoAtualAntigaEAusente()
    {
        Assert.Equal(eStatusBancoCompleto.BancoEncontradoEValidoEDaLicenca,
            DatabaseServices.ValidaBancoCompleto(CriaBanco("Atual.db", 1, 5), "CHAVE-1"));

        // An older version is not an error here: MigraVersaoBanco upgrades it afterwards.
        Assert.Equal(eStatusBancoCompleto.Desatualizado,
            DatabaseServices.ValidaBancoCompleto(CriaBanco("Antigo.db", 1, 4), "CHAVE-1"));

        Assert.Equal(eStatusBancoCompleto.BancoAcessoNegado,
            DatabaseServices.ValidaBancoCompleto(Path.Combine(_pasta, "nao-existe.db"), "CHAVE-1"));
    }

    [Fact]
    public void AtualizaDataBancoDemo_UltimaVendaFicaOntem()
    {
        var caminho = CriaBanco("Demonstracao.db", 0, 5, "2020-01-05", "2020-01-10");

        DatabaseServices.AtualizaDataBancoDemo(caminho);

        using var conexao = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = caminho }.ToString());
        conexao.Open();
        using var comando = conexao.CreateCommand();
        comando.CommandText = "SELECT Emissao FROM Venda ORDER BY ID";
        using var leitor = comando.ExecuteReader();
        var datas = new List<DateOnly>();
        while (leitor.Read())
            datas.Add(DateOnly.FromDateTime(Convert.ToDateTime(leitor.GetValue(0))));

        var ontem = DateOnly.FromDateTime(DateTime.UtcNow).AddDays(-1);
        Assert.Equal(new[] { ontem.AddDays(-5), ontem }, datas);
    }
}
