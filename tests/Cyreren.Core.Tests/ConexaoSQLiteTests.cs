/*
 * Checks ConexaoSQLite, the iConexao implementation here, against small files that Ambiente.Banco
 * builds after Ambiente.Preparar. Writes made through a disk copy or a memory copy are seen by
 * that connection but do not reach the source file. Commands run after FecharConexao open the copy
 * again. The static ValidaBanco turns missing, unreadable, tampered and old-version files into
 * demonstration or complete statuses, depending on its last argument.
 */
using Cyreren.Core.Data;
using SQLiteWrapper.Model;
using Xunit;

namespace Cyreren.Core.Tests;

public class ConexaoSQLiteTests
{
    /// <summary>
    /// Every file built here starts with this version-5 marker; the one file that doesn't, version
    /// 4, is what gives CompletoDesatualizado below.
    /// </summary>
    const string Versao5 = "CREATE TABLE X_VERSAO (VERSAO INTEGER); INSERT INTO X_VERSAO VALUES (5);";

    [Fact]
    public void OpensACopyOnDiskOrInMemoryAndLeavesTheFileAlone()
    {
        Ambiente.Preparar();
        var caminho = Ambiente.Banco(Versao5 + "CREATE TABLE VENDA (NOTA TEXT); INSERT INTO VENDA VALUES ('N1');");

        foreach (var acesso in new[] { eTipoAcesso.Disco, eTipoAcesso.Memoria })
        {
            iConexao banco = new ConexaoSQLite(caminho, "CHAVE", acesso);
            banco.ExecutarComando("INSERT INTO VENDA VALUES ('N2');");
            using (var leitor = banco.RetornarLeitor("SELECT COUNT(*) FROM VENDA;"))
            {
                Assert.True(leitor.Read());
                // The single row from the file plus the one just inserted gives 1 + 1 = 2, in each
                // access mode.
                Assert.Equal(2L, leitor.GetInt64(0));
            }
            banco.FecharConexao();
        }

        // Opened without key or access mode, the source file still counts one row, so neither copy
        // wrote back to it.
        var original = new ConexaoSQLite(caminho);
        Assert.Equal(1L, original.RetornarValor("SELECT COUNT(*) FROM VENDA;"));
        original.FecharConexao();
    }

    [Fact]
    public void ParameterizedAndBatchCommandsOpenTheDiskCopy()
    {
        Ambiente.Preparar();
        var banco = new ConexaoSQLite(Ambiente.Banco(Versao5 + "CREATE TABLE VENDA (NOTA TEXT);"), "CHAVE", eTipoAcesso.Disco);
        banco.ExecutarComando("INSERT INTO VENDA VALUES (@n);", new[] { new System.Data.SQLite.SQLiteParameter("@n", "N1") });
        banco.FecharConexao();
        // Called after FecharConexao, the batch reopens the same copy: the count below is 2, since
        // N1 is kept and N2 is added.
        banco.ExecutarComandoLote("INSERT INTO VENDA VALUES (@n);", new List<System.Data.SQLite.SQLiteParameter[]> { new[] { new System.Data.SQLite.SQLiteParameter("@n", "N2") } });
        Assert.Equal(2L, banco.RetornarValor("SELECT COUNT(*) FROM VENDA;"));
        banco.FecharConexao();
    }

    [Fact]
    public void ValidaBancoTellsDemonstrationAndCompleteStatuses()
    {
        Ambiente.Preparar();
        var ausente = Path.Combine(Ambiente.Home, "ausente.db");
        var corrompido = Path.Combine(Ambiente.Home, Guid.NewGuid() + ".db");
        File.WriteAllText(corrompido, "não é um banco");
        // A file with 21094 VendaProduto rows passes as a demonstration; the one-row file below is
        // reported as tampered.
        var demonstracao = Ambiente.Banco(Versao5 + "CREATE TABLE VENDAPRODUTO (ID INTEGER);" +
            "WITH RECURSIVE N(I) AS (SELECT 1 UNION ALL SELECT I + 1 FROM N WHERE I < 21094) INSERT INTO VENDAPRODUTO SELECT I FROM N;");
        var adulterado = Ambiente.Banco(Versao5 + "CREATE TABLE VENDAPRODUTO (ID INTEGER); INSERT INTO VENDAPRODUTO VALUES (1);");
        var antigo = Ambiente.Banco("CREATE TABLE X_VERSAO (VERSAO INTEGER); INSERT INTO X_VERSAO VALUES (4);");

        // The boolean picks the demonstration statuses (true, empty key) or the complete ones
        // (false, with the key), so the same missing and corrupt files give different members.
        Assert.Equal(eStatusBanco.DemonstracaoNaoEncontrado, ConexaoSQLite.ValidaBanco(ausente, "", true));
        Assert.Equal(eStatusBanco.DemonstracaoCorrompido, ConexaoSQLite.ValidaBanco(corrompido, "", true));
        Assert.Equal(eStatusBanco.DemonstracaoAdulterado, ConexaoSQLite.ValidaBanco(adulterado, "", true));
        Assert.Equal(eStatusBanco.DemonstracaoValido, ConexaoSQLite.ValidaBanco(demonstracao, "", true));

        Assert.Equal(eStatusBanco.CompletoNaoEncontrado, ConexaoSQLite.ValidaBanco(ausente, "CHAVE", false));
        Assert.Equal(eStatusBanco.CompletoCorrompido, ConexaoSQLite.ValidaBanco(corrompido, "CHAVE", false));
        Assert.Equal(eStatusBanco.CompletoDesatualizado, ConexaoSQLite.ValidaBanco(antigo, "CHAVE", false));
        // The version-5 demonstration file also passes the complete check, whatever its row count.
        Assert.Equal(eStatusBanco.CompletoValido, ConexaoSQLite.ValidaBanco(demonstracao, "CHAVE", false));
    }
}
