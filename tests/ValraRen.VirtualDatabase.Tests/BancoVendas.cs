using System.Data.SQLite;

namespace ValraRen.VirtualDatabase.Tests;

/// <summary>
/// A small sales file with the tables and columns the virtual database reads: three sales, four
/// lines, three clients (two of them one network), two states. Emissao is written as a date-time
/// and Quantidade as REAL, the way the integrator writes them.
/// </summary>
internal static class BancoVendas
{
    private static readonly string[] Tipos =
    [
        "Filial", "Estado", "Cidade", "Regiao", "Gerente", "Representante", "Canal", "Segmento",
        "Marca", "Linha", "Grupo", "Subgrupo", "Produto", "Cliente", "Coringa", "Venda",
    ];

    public static string Cria(bool comVendas = true)
    {
        var caminho = Path.Combine(Path.GetTempPath(), $"vdb-{Guid.NewGuid():N}.db");
        using var conexao = new SQLiteConnection($"Data Source={caminho}");
        conexao.Open();

        var sql = new List<string>
        {
            "CREATE TABLE X_VERSAO (Versao INTEGER); INSERT INTO X_VERSAO VALUES (11);",
            "CREATE TABLE X_TIPOS (ID INTEGER PRIMARY KEY, Nome VARCHAR(255), Descricao_Singular VARCHAR(255), Descricao_Plural VARCHAR(255), Genero SMALLINT, Habilitado BOOLEAN, Tabela VARCHAR(255), Categoria SMALLINT);",
            "CREATE TABLE Cidade (ID INTEGER PRIMARY KEY, Nome VARCHAR(100), EstadoID INTEGER);",
            "CREATE TABLE Produto (ID INTEGER PRIMARY KEY, Nome VARCHAR(100), GrupoID INTEGER, LinhaID INTEGER, MarcaID INTEGER, SubgrupoID INTEGER, Campo1ID INTEGER, Campo2ID INTEGER, Campo3ID INTEGER, Campo4ID INTEGER, Campo5ID INTEGER);",
            "CREATE TABLE Cliente (ID INTEGER PRIMARY KEY, Nome VARCHAR(100), CnpjInicio VARCHAR(12), CnpjTotal VARCHAR(14), CidadeID INTEGER, Endereco VARCHAR(100), CEP VARCHAR(10), Telefone VARCHAR(20), Email VARCHAR(100), Observacoes TEXT, Campo1ID INTEGER, Campo2ID INTEGER, Campo3ID INTEGER, Campo4ID INTEGER, Campo5ID INTEGER, Latitude VARCHAR(20), Longitude VARCHAR(20), StatusLocalizacaoID INTEGER, PrecisaoLocalizacaoID INTEGER, DataUltimaLocalizacao DATETIME, DataUltimaTentativa DATETIME, GooglePlaceID VARCHAR(100), BairroLocalizado VARCHAR(100));",
            "CREATE TABLE Venda (ID INTEGER PRIMARY KEY, FilialID INTEGER, RegiaoID INTEGER, GerenteID INTEGER, RepresentanteID INTEGER, CanalID INTEGER, SegmentoID INTEGER, ClienteID INTEGER NOT NULL, CoringaID INTEGER, Emissao DATE NOT NULL, Nota VARCHAR(50), Campo1ID INTEGER, Campo2ID INTEGER, Campo3ID INTEGER, Campo4ID INTEGER, Campo5ID INTEGER);",
            "CREATE TABLE VendaProduto (ID INTEGER PRIMARY KEY, VendaID INTEGER, ProdutoID INTEGER, Quantidade REAL, Litros REAL, Quilos REAL, Metros REAL, Valor DECIMAL(18,2), Rentabilidade DECIMAL(18,2), Valor1 DECIMAL(18,2), Valor2 DECIMAL(18,2), Valor3 DECIMAL(18,2), Valor4 DECIMAL(18,2), Valor5 DECIMAL(18,2));",
            "INSERT INTO Cidade VALUES (1, 'Campinas', 1), (2, 'Niteroi', 2);",
            "INSERT INTO Produto (ID, Nome, GrupoID, LinhaID, MarcaID, SubgrupoID) VALUES (1, 'P1', 1, 1, 1, 1), (2, 'P2', 1, 1, 1, 1);",
            "INSERT INTO Cliente (ID, Nome, CnpjInicio, CnpjTotal, CidadeID) VALUES (1, 'Alfa', '11111111', '11111111000101', 1), (2, 'Alfa Rio', '11111111', '11111111000202', 2), (3, 'Beta', '22222222', '22222222000103', 2);",
        };
        for (int i = 0; i < Tipos.Length; i++)
            sql.Add($"INSERT INTO X_TIPOS VALUES ({i + 1}, '{Tipos[i]}', '{Tipos[i]}', '{Tipos[i]}s', 0, 1, '{Tipos[i]}', 0);");
        foreach (var (origem, primeiro) in new[] { ("Venda", 28), ("Produto", 33), ("Cliente", 38) })
            for (int n = 1; n <= 5; n++)
            {
                sql.Add($"CREATE TABLE {origem}Campo{n} (ID INTEGER PRIMARY KEY, Nome VARCHAR(100));");
                sql.Add($"INSERT INTO X_TIPOS VALUES ({primeiro + n - 1}, '{origem}Campo{n}', 'Campo {n}', 'Campos {n}', 1, 0, '{origem}Campo{n}', 0);");
            }
        foreach (var tabela in new[] { "Filial", "Estado", "Regiao", "Gerente", "Representante", "Canal", "Segmento", "Marca", "Linha", "Grupo", "Subgrupo", "Coringa" })
            sql.Add($"CREATE TABLE {tabela} (ID INTEGER PRIMARY KEY, Nome VARCHAR(100)); INSERT INTO {tabela} VALUES (1, '{tabela} 1');");
        sql.Add("UPDATE Estado SET Nome = 'SP'; INSERT INTO Estado VALUES (2, 'RJ');");
        using (var comando = new SQLiteCommand(string.Join("\n", sql), conexao))
            comando.ExecuteNonQuery();

        if (!comVendas)
            return caminho;

        // Sale 3 holds only a negative line, so it is a return.
        foreach (var (id, cliente, emissao) in new[] { (1, 1, new DateTime(2024, 1, 10)), (2, 2, new DateTime(2024, 2, 15)), (3, 3, new DateTime(2024, 3, 20)) })
            Executa(conexao, "INSERT INTO Venda VALUES (@id, 1, 1, 1, 1, 1, 1, @cliente, 1, @emissao, @nota, NULL, NULL, NULL, NULL, NULL)",
                ("@id", id), ("@cliente", cliente), ("@emissao", emissao), ("@nota", $"NF{id}"));
        foreach (var (id, venda, produto, quantidade, valor) in new[] { (1, 1, 1, 1.5, 10m), (2, 1, 2, 2.0, 20m), (3, 2, 1, 3.0, 30m), (4, 3, 2, -1.0, -5m) })
            Executa(conexao, "INSERT INTO VendaProduto VALUES (@id, @venda, @produto, @quantidade, 0, 0, 0, @valor, 1, 0, 0, 0, 0, 0)",
                ("@id", id), ("@venda", venda), ("@produto", produto), ("@quantidade", quantidade), ("@valor", valor));
        return caminho;
    }

    private static void Executa(SQLiteConnection conexao, string sql, params (string nome, object valor)[] parametros)
    {
        using var comando = new SQLiteCommand(sql, conexao);
        foreach (var (nome, valor) in parametros)
            comando.Parameters.AddWithValue(nome, valor);
        comando.ExecuteNonQuery();
    }
}
