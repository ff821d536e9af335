/*
 * Builds small unencrypted SQLite files in a private temporary folder and runs the
 * DatabaseServices checks on them. ValidaBancoDemonstracao and ValidaBancoCompleto give status,
 * AtualizaDataBancoDemo shifts sale dates, and MigraVersaoBanco upgrades version 4 to version 5.
 * CriaBanco is the shared builder. Each test instance gets its own folder, which Dispose removes.
 */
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
    /// <summary>
    /// Created per test instance, so files with the same name in different tests do not collide.
    /// </summary>
    readonly string _pasta = Directory.CreateTempSubdirectory("services-db-").FullName;

    public void Dispose()
    {
        // Pooled connections keep the files open; clearing the pools first lets the recursive
        // delete remove them.
        SQLiteConnection.ClearAllPools();
        Directory.Delete(_pasta, true);
    }

    /// <summary>
    /// Creates a file with X_VERSAO holding versao, a Venda table and linhasVendaProduto rows in
    /// VendaProduto (IDs 1 to n, all with VendaID 1). It then adds one Venda row per emission date,
    /// with IDs following the order given.
    /// </summary>
    string CriaBanco(string nome, int linhasVendaProduto, int versao, params string[] emissoes)
    {
        var caminho = Path.Combine(_pasta, nome);
        using var conexao = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = caminho }.ToString());
        conexao.Open();
        using var comando = conexao.CreateCommand();
        // The recursive CTE always yields i = 1 first, so the WHERE @linhas > 0 filter is what
        // makes 0 insert no rows; with 3 it inserts IDs 1, 2 and 3.
        comando.CommandText = @"
            CREATE TABLE X_VERSAO (Versao INTEGER);
            INSERT INTO X_VERSAO VALUES (@versao);
            CREATE TABLE Venda (ID INTEGER PRIMARY KEY, Emissao DATE);
            CREATE TABLE VendaProduto (ID INTEGER PRIMARY KEY, VendaID INTEGER);
            WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < @linhas)
            INSERT INTO VendaProduto (ID, VendaID) SELECT i, 1 FROM n WHERE @linhas > 0;";
        comando.Parameters.AddWithValue("@versao", versao);
        comando.Parameters.AddWithValue("@linhas", linhasVendaProduto);
        comando.ExecuteNonQuery();
        foreach (var emissao in emissoes)
        {
            comando.CommandText = "INSERT INTO Venda (Emissao) VALUES (@e)";
            // The version and row-count parameters from the first command are cleared, so only @e
            // is bound on each insert.
            comando.Parameters.Clear();
            comando.Parameters.AddWithValue("@e", emissao);
            comando.ExecuteNonQuery();
        }
        return caminho;
    }

    [Fact]
    public void ValidaBancoDemonstracao_EncontradoAdulteradoCorrompido()
    {
        // 21094 rows at version 5 is accepted as the demonstration; 21095 below is reported as
        // tampered.
        Assert.Equal(eStatusBancoDemonstracao.Valido,
            DatabaseServices.ValidaBancoDemonstracao(CriaBanco("Demonstracao.db", 21094, 5)));

        // One row more or less than the shipped demonstration is tampering; 003 stops on it.
        var adulterado = DatabaseServices.ValidaBancoDemonstracao(CriaBanco("Adulterado.db", 21095, 5));
        Assert.Equal(eStatusBancoDemonstracao.Adulterado, adulterado);
        Assert.Equal(eStatusBancoDemonstracao.BancoVazio, adulterado);

        var corrompido = Path.Combine(_pasta, "Corrompido.db");
        // 4096 bytes that do not form an SQLite file are reported as BancoInvalido, a status apart
        // from a missing file.
        File.WriteAllBytes(corrompido, Enumerable.Range(0, 4096).Select(i => (byte)(i * 7)).ToArray());
        Assert.Equal(eStatusBancoDemonstracao.BancoInvalido, DatabaseServices.ValidaBancoDemonstracao(corrompido));

        Assert.Equal(eStatusBancoDemonstracao.BancoNaoEncontrado,
            DatabaseServices.ValidaBancoDemonstracao(Path.Combine(_pasta, "nao-existe.db")));
    }

    [Fact]
    public void ValidaBancoCompleto_VersaoAtualAntigaEAusente()
    {
        // A version-5 file with the key is accepted as valid for the licence.
        Assert.Equal(eStatusBancoCompleto.BancoEncontradoEValidoEDaLicenca,
            DatabaseServices.ValidaBancoCompleto(CriaBanco("Atual.db", 1, 5), "CHAVE-1"));

        // An older version is not an error here: MigraVersaoBanco upgrades it afterwards.
        Assert.Equal(eStatusBancoCompleto.Desatualizado,
            DatabaseServices.ValidaBancoCompleto(CriaBanco("Antigo.db", 1, 4), "CHAVE-1"));

        // A missing file in the complete check comes back as BancoAcessoNegado, not as a not-found
        // status.
        Assert.Equal(eStatusBancoCompleto.BancoAcessoNegado,
            DatabaseServices.ValidaBancoCompleto(Path.Combine(_pasta, "nao-existe.db"), "CHAVE-1"));
    }

    [Fact]
    public void AtualizaDataBancoDemo_UltimaVendaFicaOntem()
    {
        // No VendaProduto rows, and two sales five days apart.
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

        // The expected dates use the UTC day. The later sale lands on yesterday and the earlier
        // keeps its five-day gap, so 2020-01-05 and 2020-01-10 become yesterday minus 5 and
        // yesterday.
        var ontem = DateOnly.FromDateTime(DateTime.UtcNow).AddDays(-1);
        Assert.Equal(new[] { ontem.AddDays(-5), ontem }, datas);
    }
    [Fact]
    public async Task MigraVersaoBanco_Versao4ParaVersao5()
    {
        // The tables a version-4 database has before the upgrade, as the upgrade expects them.
        var caminho = Path.Combine(_pasta, "Banco.db");
        using (var conexao = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = caminho }.ToString()))
        {
            conexao.Open();
            using var comando = conexao.CreateCommand();
            // Version-4 schema with one row each in Venda, Cliente, X_Usuario and X_Tipos, so the
            // upgrade has data to carry across.
            comando.CommandText = @"
                CREATE TABLE X_Versao(Versao INTEGER); INSERT INTO X_Versao VALUES(4);
                CREATE TABLE X_Usuario(ID INTEGER PRIMARY KEY, Permite_Visualizar_Valor BOOLEAN); INSERT INTO X_Usuario VALUES(1, 1);
                CREATE TABLE X_Tipos(ID INTEGER PRIMARY KEY, Nome TEXT, Descricao_Singular TEXT, Descricao_Plural TEXT, Genero SMALLINT, Habilitado BOOLEAN);
                INSERT INTO X_Tipos VALUES(1, 'Filial', 'Filial', 'Filiais', 1, 1);
                CREATE TABLE PrecisaoLocalizacao(ID INTEGER PRIMARY KEY, Nome TEXT);
                CREATE TABLE Venda(ID INTEGER PRIMARY KEY, FilialID INT, RegiaoID INT, GerenteID INT, RepresentanteID INT, CanalID INT, SegmentoID INT, ClienteID INT NOT NULL, CoringaID INT, Emissao DATE NOT NULL, Nota VARCHAR(50));
                CREATE INDEX Cliente_p ON Venda(ClienteID); CREATE INDEX Segmento_p ON Venda(SegmentoID); CREATE INDEX Regiao_p ON Venda(RegiaoID);
                CREATE UNIQUE INDEX Id_Pedido_Venda ON Venda(ID); CREATE INDEX Unidade_p ON Venda(FilialID); CREATE INDEX Coringa_p ON Venda(CoringaID);
                CREATE INDEX Canal_p ON Venda(CanalID); CREATE INDEX Gerente_p ON Venda(GerenteID); CREATE INDEX Representante_p ON Venda(RepresentanteID);
                INSERT INTO Venda VALUES(1, 1, 1, 1, 1, 1, 1, 1, 1, '2024-01-05 00:00:00', 'N1');
                CREATE TABLE Cliente(ID INTEGER PRIMARY KEY, Nome TEXT NOT NULL, CnpjInicio CHAR(9) NOT NULL, CnpjTotal CHAR(13) NOT NULL, CidadeID INT NOT NULL, Endereco TEXT, Numero TEXT, Cep TEXT, Latitude TEXT, Longitude TEXT, Telefone TEXT, Email TEXT, Observacoes TEXT, StatusLocalizacaoID INT NOT NULL DEFAULT 1, PrecisaoLocalizacaoID INT);
                CREATE UNIQUE INDEX PK_T_Cliente ON Cliente(ID);
                INSERT INTO Cliente(ID, Nome, CnpjInicio, CnpjTotal, CidadeID) VALUES(1, 'Cliente', '123456789', '1234567890123', 1);
                CREATE TABLE Produto(ID INTEGER PRIMARY KEY, Nome TEXT NOT NULL, GrupoID INT, LinhaID INT, MarcaID INT, SubgrupoID INT);
                CREATE INDEX idx_Grupo ON Produto(GrupoID); CREATE INDEX idx_linha ON Produto(LinhaID); CREATE INDEX idc_Subgrupo ON Produto(SubgrupoID);
                CREATE INDEX idx_Marca ON Produto(MarcaID); CREATE UNIQUE INDEX Id_Produto ON Produto(ID);
                CREATE TABLE VendaProduto(ID INTEGER PRIMARY KEY, VendaID INT, ProdutoID INT, Quantidade REAL, Valor REAL);";
            comando.ExecuteNonQuery();
        }

        // As 003 calls it: the file itself is upgraded and its path is what gets loaded.
        var migrado = await DatabaseServices.MigraVersaoBanco(caminho, "CHAVE-1", true);

        // Called with true, the upgrade works on the file in place and returns that same path.
        Assert.Equal(caminho, migrado);
        // After the upgrade, the file passes the complete check at the current version.
        Assert.Equal(eStatusBancoCompleto.Valido, DatabaseServices.ValidaBancoCompleto(migrado, "CHAVE-1"));
        var stringConexao = DatabaseServices.GetConnectionString(migrado, "CHAVE-1");
        // The upgrade adds a ClienteCampo5 type backed by a table of the same name, and gives
        // Venda a Campo5ID column set to 1 for the existing sale.
        var tipos = Cyreren.Services.Model.Tipo.RetornaTipos(stringConexao, "CHAVE-1").ToList();
        Assert.Contains(tipos, t => t.TipoColuna == Cyreren.Services.Model.eTipo.ClienteCampo5 && t.Tabela == "ClienteCampo5");
        Assert.Equal(1L, (await DatabaseServices.QueryAsync<long>(stringConexao, "SELECT Campo5ID FROM Venda", "CHAVE-1")).Single());
    }
}
