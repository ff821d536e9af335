/*
 * Exercises the import pipeline end to end. A data source is built from a file, a command line or
 * a PostgreSQL query, imported into a new sales database, and the resulting tables are read back
 * with SQL. The unqualified helpers (Escreve, NovoBanco, Opcoes, Importa, Valor, Marco) come from
 * the statically imported Vendas class. All tests share the Ambiente fixture, so history,
 * preferences and the stub's data are common to the collection. Tests find their own records by
 * database path and restore preferences in a finally block.
 */
using Cyreren.Core.API;
using Cyreren.Integrador.Exceptions;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Model.ColunaDestino;
using Cyreren.Integrador.Repositories;
using Cyreren.Integrador.Services;
using Dapper;
using static Integrador.Tests.Vendas;

namespace Integrador.Tests;

[Collection("Integrador")]
public class ImportacaoTests(Ambiente ambiente)
{
    private string Pasta => ambiente.Pasta;

    /// <summary>
    /// Resolves under the HOME the fixture redirected before any test ran.
    /// </summary>
    private static string PastaIntegrador => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cyreren", "Integrador");

    [Theory]
    [InlineData("csv", true, false)]
    [InlineData("txt", false, true)]
    [InlineData("xlsx", true, false)]
    public async Task Arquivo_EmBancoNovo_GravaVendasItensEDimensoes(string formato, bool cabecalho, bool normaliza)
    {
        var banco = NovoBanco(Pasta);
        // The same rows are written in each format. csv and xlsx carry a header row; txt has none
        // and is also read with normalization.
        var fonte = FonteDadosFactory.GetFonteDadosFromArquivo(Escreve(Pasta, formato, Marco()));
        var opcoes = Opcoes(cabecalho);
        opcoes.Normaliza = normaliza;

        var resultado = await Importa(fonte, banco, opcoes);

        Assert.Equal(new DateTime(2024, 3, 5), resultado.PeriodoImportado.Inicial);
        Assert.Equal(2, Valor<int>(banco, "SELECT COUNT(*) FROM Venda"));
        Assert.Equal(3, Valor<int>(banco, "SELECT COUNT(*) FROM VendaProduto"));
        // Expected totals of the base rows: two sales with three items summing 350.5, over two
        // distinct products.
        Assert.Equal(350.5, Valor<double>(banco, "SELECT SUM(Valor) FROM VendaProduto"));
        Assert.Equal(2, Valor<int>(banco, "SELECT COUNT(*) FROM Produto"));
        // Twelve digits are expected: the CNPJ without punctuation and without its two check
        // digits, as 12.345.678/0001-90 gives 123456780001.
        Assert.Equal("123456780001", Valor<string>(banco, "SELECT CnpjTotal FROM Cliente ORDER BY ID LIMIT 1"));
        Assert.Equal(200.0, Valor<double>(banco, "SELECT SUM(vp.Valor) FROM VendaProduto vp JOIN Venda v ON v.ID = vp.VendaID JOIN Filial f ON f.ID = v.FilialID WHERE f.Nome = 'Filial Sul'"));
        // With Normaliza set, accents are expected to be stripped from names.
        Assert.Equal(normaliza ? "Padaria Sao Joao" : "Padaria São João", Valor<string>(banco, "SELECT Nome FROM Cliente ORDER BY ID LIMIT 1"));
        Assert.NotNull(Valor<string>(banco, "SELECT Ultima_Integracao FROM X_VERSAO"));
        // Two branches split the data, one representative does not.
        Assert.True(Valor<bool>(banco, "SELECT Habilitado FROM X_TIPOS WHERE Nome = 'Filial'"));
        Assert.False(Valor<bool>(banco, "SELECT Habilitado FROM X_TIPOS WHERE Nome = 'Representante'"));

        // Valra Ren (006) loads the database written here.
        var vdb = await ValraRen.VirtualDatabase.DataModel.Database.GetVirtualDatabase(banco, Ambiente.Chave, null!, [], null!);
        // The reading side must see the same two sales and the same total, read back as decimal.
        Assert.Equal(2, vdb.TodasVendas.Count());
        Assert.Equal(350.5m, vdb.TodasVendasProduto.Sum(vp => vp.Valor));
        Assert.Equal(new DateOnly(2024, 3, 5), vdb.PeriodoPermitido.Inicial);
    }

    [Fact]
    public void ColunaNF_LeANotaDaLinhaImportada()
    {
        // Only the first base row, parsed with the layout from the preferences and a comma as the
        // decimal separator.
        var linha = FonteDadosFactory.GetFonteDadosFromArquivo(Escreve(Pasta, "csv", Marco()[..1]))
            .GetLinhas(LayoutRepository.Get(), true, eSeparadorDecimal.Virgula, false).Single();

        Assert.Equal("1001", ColunaDestinoFactory.GetColunaDestino(eTipoColunaImportacao.NF).ValorFromFonte(linha));
    }

    [Fact]
    public async Task Query_PostgreSql_PelaLinhaDeComando_GravaVendasEHistorico()
    {
        // Needs a PostgreSQL server on localhost with this role and database.
        const string conexao = "Host=127.0.0.1;Username=cyreren;Password=cyreren;Database=cyreren";
        using (var pg = new Npgsql.NpgsqlConnection(conexao))
        {
            // Recreates the table with one text column per header name, then inserts each base row
            // with named parameters p0, p1 and so on.
            pg.Execute("DROP TABLE IF EXISTS vendas_integrador; CREATE TABLE vendas_integrador(" + string.Join(", ", Cabecalho.Select(c => c + " text")) + ")");
            foreach (var linha in Marco())
                pg.Execute("INSERT INTO vendas_integrador VALUES(" + string.Join(", ", linha.Select((_, i) => "@p" + i)) + ")",
                    new DynamicParameters(linha.Select((v, i) => ("p" + i, v)).ToDictionary(x => x.Item1, x => (object)x.v)));
        }
        var query = Path.Combine(Pasta, "vendas.sql");
        File.WriteAllText(query, "SELECT " + string.Join(", ", Cabecalho) + " FROM vendas_integrador");
        var banco = NovoBanco(Pasta);
        // The same argument form the scheduled run receives; both the parameters and the data
        // source are parsed from it.
        string[] args = ["importar-query", "-banco", banco, "-string-conexao", conexao, "-query", query, "-tipo-banco", "7"];

        var parametros = ParametersServices.GetParametrosImportacaoQuery(args);
        var fonte = FonteDadosFactory.GetFonteDadosFromParametros(args);
        var opcoes = Opcoes();
        // Marks the run as automatic, which the history tuple below checks.
        opcoes.Automatico = true;
        await Importa(fonte, parametros.Banco, opcoes);

        Assert.Equal(3, Valor<int>(banco, "SELECT COUNT(*) FROM VendaProduto"));
        Assert.Equal(350.5, Valor<double>(banco, "SELECT SUM(Valor) FROM VendaProduto"));
        var registro = HistoricoRepository.GetAll().Single(r => r.CaminhoCompleto == banco);
        Assert.Equal(("Adicionar vendas", query, true, true), (registro.Operacao, registro.CaminhoArquivo, registro.Sucesso, registro.Automatico));
        // The local backup of the run is named after its history record.
        Assert.True(File.Exists(Path.Combine(PastaIntegrador, "backups", $"{registro.ID}.zip")));
    }

    [Fact]
    public async Task LinhaInvalida_DevolveOsErrosEDeixaOBancoIntacto()
    {
        var banco = NovoBanco(Pasta);
        // A first valid import, so the rejected one has existing data to leave untouched.
        await Importa(FonteDadosFactory.GetFonteDadosFromArquivo(Escreve(Pasta, "csv", Marco())), banco, Opcoes());
        var antes = File.ReadAllBytes(banco);
        var linhas = new List<string[]> { Linha("2001", "10/04/2024", "Matriz", "abc", "", "12.345.678/0001-90", "Pão"), Linha("2002", "31/02/2024", "Matriz", "1,00", "Loja", "1", "Pão") };
        var arquivo = Escreve(Pasta, "csv", linhas);

        var erro = await Assert.ThrowsAsync<ValidacaoArquivoImportacaoException>(() => Importa(FonteDadosFactory.GetFonteDadosFromArquivo(arquivo), banco, Opcoes()));

        Assert.Equal([(2, eTipoErro.ValorNaoNumerico), (2, eTipoErro.ClienteObrigatorio), (3, eTipoErro.DataInvalida)],
            erro.Erros.Select(e => (e.NumeroLinha, e.TipoErro)));
        // A rejected file leaves the database file unchanged byte for byte.
        Assert.Equal(antes, File.ReadAllBytes(banco));

        // The command-line runner records the rejected rows in the history.
        HistoricoServices.IncluiHistoricoErroValidacao(banco, "Adicionar vendas", arquivo, true, erro.Erros);
        // Picked by path and failure, since the successful import above may also have left records
        // for this database.
        var registro = HistoricoRepository.GetAll().Single(r => r.CaminhoCompleto == banco && !r.Sucesso);
        Assert.Equal([2, 2, 3], HistoricoRepository.GetErros(registro.ID).Select(e => e.Linha));
    }

    [Fact]
    public async Task DatasExistentes_RecusadasAdicionadasOuSubstituidas()
    {
        var banco = NovoBanco(Pasta);
        await Importa(FonteDadosFactory.GetFonteDadosFromArquivo(Escreve(Pasta, "csv", Marco())), banco, Opcoes());
        // One row on a date already imported, with a new product and a new customer.
        var novas = Escreve(Pasta, "csv", [Linha("1003", "06/03/2024", "Matriz", "10,00", "Mercado Sul", "98.765.432/0001-10", "Café")]);

        // By default a date already in the database rejects the file.
        var erro = await Assert.ThrowsAsync<ValidacaoArquivoImportacaoException>(() => Importa(FonteDadosFactory.GetFonteDadosFromArquivo(novas), banco, Opcoes()));
        Assert.Equal(eTipoErro.DataJaExistente, Assert.Single(erro.Erros).TipoErro);

        var adiciona = Opcoes();
        adiciona.AdicionaDataExistente = true;
        await Importa(FonteDadosFactory.GetFonteDadosFromArquivo(novas), banco, adiciona);
        Assert.Equal(3, Valor<int>(banco, "SELECT COUNT(*) FROM Venda"));
        // Adding keeps what is there: 350.5 plus 10.00 gives 360.5 across three sales.
        Assert.Equal(360.5, Valor<double>(banco, "SELECT SUM(Valor) FROM VendaProduto"));

        var substitui = Opcoes();
        substitui.ApagarVendasExistentes = true;
        await Importa(FonteDadosFactory.GetFonteDadosFromArquivo(novas), banco, substitui);
        // Replacing is expected to leave only the new row's sale, product and customer.
        Assert.Equal(1, Valor<int>(banco, "SELECT COUNT(*) FROM Venda"));
        Assert.Equal("Café", Valor<string>(banco, "SELECT Nome FROM Produto"));
        Assert.Equal(1, Valor<int>(banco, "SELECT COUNT(*) FROM Cliente"));
    }

    [Fact]
    public async Task ExcluirPeriodo_PelaLinhaDeComando_ApagaAsVendasEOQueFicouSemUso()
    {
        var banco = NovoBanco(Pasta);
        await Importa(FonteDadosFactory.GetFonteDadosFromArquivo(Escreve(Pasta, "csv", Marco())), banco, Opcoes());

        // Dates are passed as day/month/year arguments.
        var p = ParametersServices.GetParametrosExclusao(["excluir", "-banco", banco, "-data-inicial", "06/03/2024", "-data-final", "06/03/2024"]);
        await IntegracaoServices.ExcluirVendasAsync(p.Banco, Ambiente.Chave, p.DataInicial, p.DataFinal);

        // Deleting the later day is expected to leave note 1001 with its two items, one customer
        // and one branch.
        Assert.Equal("1001", Valor<string>(banco, "SELECT Nota FROM Venda"));
        Assert.Equal(2, Valor<int>(banco, "SELECT COUNT(*) FROM VendaProduto"));
        Assert.Equal(1, Valor<int>(banco, "SELECT COUNT(*) FROM Cliente"));
        Assert.Equal("Matriz", Valor<string>(banco, "SELECT Nome FROM Filial"));
        // The start comes after the end here (the final date, then the day before the initial
        // date), and the call must throw.
        await Assert.ThrowsAsync<Exception>(() => IntegracaoServices.ExcluirVendasAsync(banco, Ambiente.Chave, p.DataFinal, p.DataInicial.AddDays(-1)));
    }

    [Fact]
    public async Task ExcluirPeriodo_ApagaOCoringaSemVendasEDesligaADimensao()
    {
        // A layout and a file with one more column, mapped to Coringa, as the user configures them.
        var preferencias = PreferenciasServices.GetPreferencias();
        // Adds column 20 as Coringa; the file below carries that extra column.
        preferencias.Importacao.LayoutImportacao.Add(new LayoutImportacaoItem(eTipoColunaImportacao.Coringa, 20));
        PreferenciasServices.SavePreferencias(preferencias);
        try
        {
            var banco = NovoBanco(Pasta);
            var arquivo = Path.Combine(Pasta, $"vendas-{Guid.NewGuid():N}.csv");
            // Index 0 is the header, the first two data rows get Balcão and the rest get Entrega;
            // the file is written in Latin1.
            File.WriteAllLines(arquivo, Marco().Prepend(Cabecalho).Select((l, i) => string.Join(";", l) + ";" + (i == 0 ? "Coringa" : i < 3 ? "Balcão" : "Entrega")), System.Text.Encoding.Latin1);
            await Importa(FonteDadosFactory.GetFonteDadosFromArquivo(arquivo), banco, Opcoes());
            Assert.True(Valor<bool>(banco, "SELECT Habilitado FROM X_TIPOS WHERE Nome = 'Coringa'"));

            await IntegracaoServices.ExcluirVendasAsync(banco, Ambiente.Chave, new DateTime(2024, 3, 6), new DateTime(2024, 3, 6));

            // Expected after the deletion: only Balcão remains, and with a single value the
            // dimension is disabled.
            Assert.Equal("Balcão", Valor<string>(banco, "SELECT group_concat(Nome) FROM Coringa"));
            Assert.False(Valor<bool>(banco, "SELECT Habilitado FROM X_TIPOS WHERE Nome = 'Coringa'"));
        }
        finally
        {
            // Drops the added layout item so the other tests in the shared fixture keep the
            // default layout.
            preferencias.Importacao.LayoutImportacao.Remove(preferencias.Importacao.LayoutImportacao.Count - 1);
            PreferenciasServices.SavePreferencias(preferencias);
        }
    }

    [Fact]
    public async Task Geolocalizacao_ClientesDoCacheRecebemAsCoordenadas()
    {
        var pasta = Directory.CreateDirectory(Path.Combine(Pasta, "geo")).FullName;
        // Seeds the geolocation cache in its own folder, and the database is created in that same
        // folder.
        var cache = new CacheGeolocalizacoesRepository(pasta);
        cache.CreateCacheIfNotExists();
        await cache.Update(new ClienteLocalizacao { CNPJ = "123456780001", Latitude = "-23.55", Longitude = "-46.63" });
        var banco = NovoBanco(pasta);

        await Importa(FonteDadosFactory.GetFonteDadosFromArquivo(Escreve(Pasta, "csv", Marco())), banco, Opcoes());

        // The cached CNPJ gets its coordinates and precision 2; the customer missing from the
        // cache keeps 0 and 0.
        Assert.Equal("-23.55;-46.63;2", Valor<string>(banco, "SELECT Latitude || ';' || Longitude || ';' || PrecisaoLocalizacaoID FROM Cliente WHERE CnpjTotal = '123456780001'"));
        Assert.Equal("0;0", Valor<string>(banco, "SELECT Latitude || ';' || Longitude FROM Cliente WHERE CnpjTotal = '987654320001'"));
    }

    [Fact]
    public async Task EnvioMobile_SobeOBancoComPermissoesParaOServidor()
    {
        // The token authorizes the upload to the stub.
        var login = await UsuarioCliente.LoginAsync("adm@teste.example", "s");
        var banco = NovoBanco(Pasta);
        var opcoes = Opcoes();
        opcoes.EnviarParaMobile = true;

        var resultado = await Importa(FonteDadosFactory.GetFonteDadosFromArquivo(Escreve(Pasta, "csv", Marco())), banco, opcoes, login.Token);

        Assert.Equal(eSincronizacaoBanco.Sincronizado, resultado.Mobile);
        // The stub stores the upload under the licence key. It is LZMA-compressed, so it is
        // unpacked before being read as a database.
        var enviado = Assert.Single(Directory.GetFiles(Path.Combine(ambiente.DadosCrm, "mobile", Ambiente.Chave)));
        var mobile = Path.Combine(Pasta, "mobile.db");
        Cyreren.Core.Helpers.CompactHelpers.DescompactLZMAFile(enviado, mobile);
        // The representative (user 2) may see only the branch of his permission set.
        Assert.Equal("Matriz", Valor<string>(mobile, "SELECT group_concat(f.Nome) FROM FilialUsuario fu JOIN Filial f ON f.ID = fu.FilialID WHERE fu.UsuarioID = 2"));
        // The stub also records the mobile update on the customer.
        Assert.Contains("UltimaAtualizacaoMobile", File.ReadAllText(Path.Combine(ambiente.DadosCrm, "clientes", Ambiente.Chave, "cliente.json")));
    }
}
