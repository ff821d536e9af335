/*
 * Builds a version-4 sales database and checks that the upgrade to the current schema and password
 * happens in the right order. First it confirms the database is reported as complete but outdated,
 * and that DatabaseUpgradeService refuses it. After DatabaseServices.AtualizaVersaoBancoAsync, the
 * same checks must pass, and the file must be encrypted. Later connections therefore need the
 * password derived from the same licence key.
 */
using System.Data.SQLite;
using Cyreren.Core.Data;
using Cyreren.Core.Services;
using Xunit;

namespace Cyreren.Core.Tests;

/// <summary>
/// Each run gets its own database file from Ambiente.Banco, so tests never share state.
/// </summary>
public class AtualizacaoBancoTests
{
    // A sales database as version 4 left it: the tables and indexes the migration to 5 rebuilds.
    const string Versao4 = @"
        CREATE TABLE X_VERSAO (VERSAO INTEGER); INSERT INTO X_VERSAO VALUES (4);
        CREATE TABLE X_Usuario (Id_Usuario INTEGER PRIMARY KEY, Nome TEXT, Permite_Visualizar_Valor BOOLEAN);
        INSERT INTO X_Usuario VALUES (1, 'Ana', 0);
        CREATE TABLE X_Tipos (ID INTEGER PRIMARY KEY, Nome TEXT, Descricao_Singular TEXT, Descricao_Plural TEXT, Genero INTEGER, Habilitado INTEGER);
        INSERT INTO X_Tipos VALUES (1, 'Filial', 'Filial', 'Filiais', 1, 1);
        CREATE TABLE PrecisaoLocalizacao (ID INTEGER PRIMARY KEY, Nome TEXT);
        CREATE TABLE Venda (ID INTEGER PRIMARY KEY, FilialID INTEGER, RegiaoID INTEGER, GerenteID INTEGER, RepresentanteID INTEGER,
            CanalID INTEGER, SegmentoID INTEGER, ClienteID INTEGER, CoringaID INTEGER, Emissao DATETIME, Nota TEXT);
        CREATE INDEX Cliente_p ON Venda(ClienteID); CREATE INDEX Segmento_p ON Venda(SegmentoID); CREATE INDEX Regiao_p ON Venda(RegiaoID);
        CREATE INDEX Id_Pedido_Venda ON Venda(ID); CREATE INDEX Unidade_p ON Venda(FilialID); CREATE INDEX Coringa_p ON Venda(CoringaID);
        CREATE INDEX Canal_p ON Venda(CanalID); CREATE INDEX Gerente_p ON Venda(GerenteID); CREATE INDEX Representante_p ON Venda(RepresentanteID);
        INSERT INTO Venda VALUES (1, 1, 1, 1, 1, 1, 1, 1, 1, '2024-01-02', 'NF-1');
        CREATE TABLE Cliente (ID INTEGER PRIMARY KEY, Nome TEXT, CnpjInicio TEXT, CnpjTotal TEXT, CidadeID INTEGER, Endereco TEXT, Numero TEXT,
            Cep TEXT, Latitude TEXT, Longitude TEXT, Telefone TEXT, Email TEXT, Observacoes TEXT, StatusLocalizacaoID INTEGER, PrecisaoLocalizacaoID INTEGER);
        CREATE UNIQUE INDEX PK_T_Cliente ON Cliente(ID);
        INSERT INTO Cliente VALUES (1, 'Mercado', '123456789', '1234567890123', 1, 'Rua A', '10', '', '0', '0', '', '', '', 1, NULL);
        CREATE TABLE Produto (ID INTEGER PRIMARY KEY, Nome TEXT, GrupoID INTEGER, LinhaID INTEGER, MarcaID INTEGER, SubgrupoID INTEGER);
        CREATE INDEX idx_Grupo ON Produto(GrupoID); CREATE INDEX idx_linha ON Produto(LinhaID); CREATE INDEX idc_Subgrupo ON Produto(SubgrupoID);
        CREATE INDEX idx_Marca ON Produto(MarcaID); CREATE UNIQUE INDEX Id_Produto ON Produto(ID);
        INSERT INTO Produto VALUES (1, 'Arroz', 1, 1, 1, 1);
        CREATE TABLE VendaProduto (ID INTEGER PRIMARY KEY, VendaID INTEGER, ProdutoID INTEGER, Quantidade REAL);
        INSERT INTO VendaProduto VALUES (1, 1, 1, 3);";

    [Fact]
    public async Task MigratesVersion4ToTheExpectedVersion()
    {
        Ambiente.Preparar();
        // The file is created without a password. Encryption only comes from the migration.
        var caminho = Ambiente.Banco(Versao4);
        // The licence key passed here must match the one used for the password later.
        Assert.Equal(eStatusBanco.CompletoDesatualizado, DatabaseServices.ValidaBanco(caminho, "CHAVE", false));
        // The Integrador's import refuses databases older than 5 (DatabaseUpgradeService).
        await Assert.ThrowsAsync<Exception>(() => DatabaseUpgradeService.AtualizaBancoSeNecessarioAsync(caminho, "CHAVE"));

        // Every schema step runs first; the last one sets the password from the licence key (sqlite3mc).
        await DatabaseServices.AtualizaVersaoBancoAsync(caminho, "CHAVE", false);

        Assert.Equal(eStatusBanco.CompletoValido, DatabaseServices.ValidaBanco(caminho, "CHAVE", false));
        // No exception is the assertion here: the migrated database is now accepted.
        await DatabaseUpgradeService.AtualizaBancoSeNecessarioAsync(caminho, "CHAVE");
        // Refused without the password, opened with the licence key's.
        Assert.True(Cyreren.Core.Helpers.DatabaseHelpers.BancoPossuiSenha(caminho, "CHAVE"));
        // A connection without this password would be refused once the migration has encrypted the
        // file.
        using var conexao = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = caminho, Password = Cyreren.Core.Helpers.DatabaseHelpers.GetSenhaBanco("CHAVE") }.ToString());
        conexao.Open();
        // Each of the four tables has one row, so the cross join yields exactly one row and
        // ExecuteScalar reads its single concatenated text. Three of the columns exist only after
        // the migration.
        using var comando = new SQLiteCommand("SELECT Venda.Nota || Cliente.NumeroLocalizado || Produto.Campo1ID || X_Usuario.Permite_Visualizar_Valor_1 FROM Venda, Cliente, Produto, X_Usuario;", conexao);
        // The version-4 rows give Nota 'NF-1', Numero '10', product ids of 1 and
        // Permite_Visualizar_Valor 0. The expected "NF-1" + "10" + "1" + "0" means the migration
        // carried those values into the new columns.
        Assert.Equal("NF-1" + "10" + "1" + "0", comando.ExecuteScalar());
    }
}
