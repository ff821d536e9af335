/*
 * Writes sales rows as CSV with a header, as fixed-width text without one, or as xlsx with a
 * header row, and creates an empty database file. It then runs
 * IntegracaoServices.ImportarVendasAsync with the environment's key and reads single values back
 * from the encrypted SQLite result through Dapper. Tests call Escreve and NovoBanco first, then
 * Importa, then Valor.
 */
using System.Data.SQLite;
using System.Text;
using ClosedXML.Excel;
using Cyreren.Core.Helpers;
using Cyreren.Integrador.Model.FonteDados;
using Cyreren.Integrador.Services;
using Dapper;

namespace Integrador.Tests;

/// <summary>
/// Sales rows in the default layout of a first opening (LayoutRepository.GetLayoutPadrao), written
/// as the files the user imports, and reads of the resulting sales database.
/// </summary>
public static class Vendas
{
    public static readonly string[] Cabecalho = ["NF", "Dia", "Mes", "Ano", "Filial", "Representante", "Valor", "Quantidade", "Rentabilidade", "Cliente", "Estado", "Cidade", "CNPJ", "Endereco", "CEP", "Telefone", "Email", "Produto"];
    /// <summary>
    /// Holds one width per Cabecalho entry, in the same order; Escreve pads each value to its width
    /// without cutting it, so a value longer than its width shifts every later column.
    /// </summary>
    private static readonly int[] Larguras = [6, 2, 2, 4, 20, 30, 11, 11, 11, 50, 2, 30, 18, 150, 9, 100, 100, 50];

    /// <summary>
    /// The date must be dd/MM/yyyy: for 05/03/2024 the slices give 05, 03 and 2024 for Dia, Mes and
    /// Ano.
    /// </summary>
    public static string[] Linha(string nf, string data, string filial, string valor, string cliente, string cnpj, string produto) =>
        [nf, data[..2], data[3..5], data[6..], filial, "Ana", valor, "2", "1,00", cliente, "SP", "São Paulo", cnpj, "Rua A, 10", "01000-000", "11 5555-0101", "c@teste.example", produto];

    /// <summary>Two sales on two days: 1001 (two items) and 1002.</summary>
    public static List<string[]> Marco() =>
    [
        Linha("1001", "05/03/2024", "Matriz", "100,50", "Padaria São João", "12.345.678/0001-90", "Pão"),
        Linha("1001", "05/03/2024", "Matriz", "50,00", "Padaria São João", "12.345.678/0001-90", "Leite"),
        Linha("1002", "06/03/2024", "Filial Sul", "200,00", "Mercado Sul", "98.765.432/0001-10", "Pão"),
    ];

    public static string Escreve(string pasta, string formato, List<string[]> linhas)
    {
        // A new GUID name on each call keeps files from several tests in the same folder apart.
        var arquivo = Path.Combine(pasta, $"vendas-{Guid.NewGuid():N}.{formato}");
        var latin1 = Encoding.Latin1;
        switch (formato)
        {
            case "csv":
                File.WriteAllLines(arquivo, linhas.Prepend(Cabecalho).Select(l => string.Join(";", l)), latin1);
                break;
            case "txt":
                // Unlike the csv and xlsx branches, this one writes no header line.
                File.WriteAllLines(arquivo, linhas.Select(l => string.Concat(l.Select((v, i) => v.PadRight(Larguras[i])))), latin1);
                break;
            case "xlsx":
                using (var wb = new XLWorkbook())
                {
                    var ws = wb.AddWorksheet("Vendas");
                    var todas = linhas.Prepend(Cabecalho).ToList();
                    for (var r = 0; r < todas.Count; r++)
                        for (var c = 0; c < todas[r].Length; c++)
                            ws.Cell(r + 1, c + 1).SetValue(todas[r][c]);
                    wb.SaveAs(arquivo);
                }
                break;
        }
        // For a format other than the three cases nothing is written, yet the path is still
        // returned.
        return arquivo;
    }

    /// <summary>A new sales database as the user picks it: an empty file.</summary>
    public static string NovoBanco(string pasta)
    {
        var banco = Path.Combine(pasta, $"vendas-{Guid.NewGuid():N}.db");
        // A zero-byte file, not a missing one, is what the import receives as a new database.
        File.WriteAllBytes(banco, []);
        return banco;
    }

    /// <summary>
    /// A decimal comma matches values such as 100,50 written by Linha.
    /// </summary>
    public static ImportarVendasOptions Opcoes(bool cabecalho = true) =>
        new() { PossuiCabecalho = cabecalho, SeparadorDecimal = Cyreren.Integrador.Model.eSeparadorDecimal.Virgula };

    public static Task<ImportarVendasResultado> Importa(FonteDados fonte, string banco, ImportarVendasOptions opcoes, string token = null) =>
        IntegracaoServices.ImportarVendasAsync(fonte, banco, Ambiente.Chave, token, opcoes, null, CancellationToken.None);

    public static T Valor<T>(string banco, string sql)
    {
        // The import encrypts the database with the licence's password.
        using var c = new SQLiteConnection($"Data Source={banco};Version=3;Password={DatabaseHelpers.GetSenhaBanco(Ambiente.Chave)}");
        return c.ExecuteScalar<T>(sql);
    }
}
