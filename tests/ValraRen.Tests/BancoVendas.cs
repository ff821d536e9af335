/*
 * Builds a throwaway SQLite sales file for the tests and returns its path. Cria creates a uniquely
 * named file in the temp folder and runs the schema, the seed rows and one empty table per lookup
 * and field table as a single batch. It then inserts the type registry, one row per lookup table,
 * and one sale with one product line for each entry of Vendas. Executa binds named parameters and
 * runs one statement on the connection Cria passes it. Tests also read Vendas as their expected
 * data, so its order fixes the sale IDs and note numbers.
 */
using System.Data.SQLite;

namespace ValraRen.Tests;

/// <summary>
/// A small sales file in the integrator's layout, loaded by 006. Six customers, each with one
/// kind of history up to the last sale of the file (2024-12-20), one product line of quantity 2
/// per sale:
/// Alfa buys every two months and twice in November, Beta stopped in February, Gama first bought
/// in December, Delta never bought, Epsilon came back in November after ten months, Zeta last
/// bought in August.
/// </summary>
internal static class BancoVendas
{
    /// <summary>
    /// Position sets the sale ID and note: entry i becomes sale i + 1 and NF{i + 1}, so Alfa's
    /// first sale is NF1, Beta's second is sale 10 and Zeta's first is sale 14. Totals per client:
    /// Alfa 900, Beta 400, Epsilon 270, Zeta 240 and Gama 50, 1860 in all; client 4 has no entry.
    /// </summary>
    public static readonly (int cliente, DateTime emissao, decimal valor)[] Vendas =
    [
        (1, new(2024, 1, 10), 100m), (1, new(2024, 3, 10), 100m), (1, new(2024, 5, 10), 100m), (1, new(2024, 7, 10), 100m),
        (1, new(2024, 9, 10), 100m), (1, new(2024, 11, 10), 100m), (1, new(2024, 11, 25), 200m), (1, new(2024, 12, 20), 100m),
        (2, new(2024, 1, 15), 200m), (2, new(2024, 2, 15), 200m),
        (3, new(2024, 12, 1), 50m),
        (5, new(2024, 1, 5), 150m), (5, new(2024, 11, 1), 120m),
        (6, new(2024, 2, 1), 80m), (6, new(2024, 4, 1), 80m), (6, new(2024, 8, 1), 80m),
    ];

    /// <summary>
    /// Position plus one becomes the X_TIPOS ID, so Filial is 1, Cliente 14 and Venda 16; these IDs
    /// must stay clear of the field types' 28 to 42.
    /// </summary>
    private static readonly string[] Tipos =
    [
        "Filial", "Estado", "Cidade", "Regiao", "Gerente", "Representante", "Canal", "Segmento",
        "Marca", "Linha", "Grupo", "Subgrupo", "Produto", "Cliente", "Coringa", "Venda",
    ];

    public static string Cria()
    {
        // A GUID in the name gives every call its own file, so tests never see each other's rows;
        // the file is left on disk for the caller to load.
        var caminho = Path.Combine(Path.GetTempPath(), $"valra-{Guid.NewGuid():N}.db");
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
            "INSERT INTO Cidade VALUES (1, 'Campinas', 1);",
            "INSERT INTO Produto (ID, Nome, GrupoID, LinhaID, MarcaID, SubgrupoID) VALUES (1, 'P1', 1, 1, 1, 1);",
            "INSERT INTO Cliente (ID, Nome, CnpjInicio, CnpjTotal, CidadeID) VALUES (1, 'Alfa', '1', '1', 1), (2, 'Beta', '2', '2', 1), (3, 'Gama', '3', '3', 1), (4, 'Delta', '4', '4', 1), (5, 'Epsilon', '5', '5', 1), (6, 'Zeta', '6', '6', 1);",
        };
        // Five field tables per base table, with type IDs running from a base plus n - 1: Venda 28
        // to 32, Produto 33 to 37, Cliente 38 to 42. ProdutoCampo3, for example, gets 33 + 3 - 1 =
        // 35, and n is kept for the field's labels.
        var campos = new[] { ("Venda", 28), ("Produto", 33), ("Cliente", 38) }.SelectMany(x => Enumerable.Range(1, 5).Select(n => (tabela: $"{x.Item1}Campo{n}", id: x.Item2 + n - 1, n))).ToList();
        var cadastros = new[] { "Filial", "Estado", "Regiao", "Gerente", "Representante", "Canal", "Segmento", "Marca", "Linha", "Grupo", "Subgrupo", "Coringa" };
        // Each field and lookup table gets only ID and Nome; they are appended after the seed
        // statements so the whole list runs as one newline-joined command.
        sql.AddRange(campos.Select(c => c.tabela).Concat(cadastros).Select(tabela => $"CREATE TABLE {tabela} (ID INTEGER PRIMARY KEY, Nome VARCHAR(100));"));
        using (var comando = new SQLiteCommand(string.Join("\n", sql), conexao))
            comando.ExecuteNonQuery();

        // @nome fills both Nome and Tabela, so each type's table carries its own name; Categoria
        // is fixed at 0.
        const string tipo = "INSERT INTO X_TIPOS VALUES (@id, @nome, @singular, @plural, @genero, @habilitado, @nome, 0)";
        // Main types are enabled, with genero 0 and a plural formed by adding "s".
        for (int i = 0; i < Tipos.Length; i++)
            Executa(conexao, tipo, ("@id", i + 1), ("@nome", Tipos[i]), ("@singular", Tipos[i]), ("@plural", Tipos[i] + "s"), ("@genero", 0), ("@habilitado", 1));
        // Field types are disabled, with genero 1 and labels such as "Campo 3".
        foreach (var (tabela, id, n) in campos)
            Executa(conexao, tipo, ("@id", id), ("@nome", tabela), ("@singular", $"Campo {n}"), ("@plural", $"Campos {n}"), ("@genero", 1), ("@habilitado", 0));
        // Each lookup table holds a single row with ID 1, named like "Estado 1", and every sale
        // points at it.
        foreach (var tabela in cadastros)
            Executa(conexao, $"INSERT INTO {tabela} VALUES (1, @nome)", ("@nome", $"{tabela} 1"));

        for (int id = 1; id <= Vendas.Length; id++)
        {
            var (cliente, emissao, valor) = Vendas[id - 1];
            // Every dimension column is 1, the only row of each lookup table; the five field links
            // stay NULL.
            Executa(conexao, "INSERT INTO Venda VALUES (@id, 1, 1, 1, 1, 1, 1, @cliente, 1, @emissao, @nota, NULL, NULL, NULL, NULL, NULL)",
                ("@id", id), ("@cliente", cliente), ("@emissao", emissao), ("@nota", $"NF{id}"));
            // @id fills both the line ID and VendaID, giving one line per sale with quantity 2.
            // Profitability is a quarter of the value, so 100 gives 25 and every margin comes out
            // at 25%.
            Executa(conexao, "INSERT INTO VendaProduto VALUES (@id, @id, 1, 2, 0, 0, 0, @valor, @rentabilidade, 0, 0, 0, 0, 0)",
                ("@id", id), ("@valor", valor), ("@rentabilidade", valor / 4));
        }
        // The connection is disposed as the method returns, after the path has been taken.
        return caminho;
    }

    /// <summary>
    /// Each name is bound once, and SQLite fills every place where that name appears in the SQL.
    /// </summary>
    private static void Executa(SQLiteConnection conexao, string sql, params (string nome, object valor)[] parametros)
    {
        using var comando = new SQLiteCommand(sql, conexao);
        foreach (var (nome, valor) in parametros)
            comando.Parameters.AddWithValue(nome, valor);
        comando.ExecuteNonQuery();
    }
}
