/*
 * Checks how ParametersServices reads command-line arguments in three forms: the flag form that
 * starts with a verb such as importar-arquivo, the positional form that starts with a number, and
 * the excluir form with dd/MM/yyyy dates. It also checks which inputs are rejected and with which
 * exception type.
 */
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Model.FonteDados;
using Cyreren.Integrador.Services;

namespace Integrador.Tests;

public class ParametrosTests
{
    [Fact]
    public void FormatoNovo_ImportarArquivo()
    {
        // Flags without a value (-apagar, -adiciona-data-existente) are set just by being present;
        // -cloud is left out here, so Cloud is expected to be false.
        string[] args = ["importar-arquivo", "-banco", "/d/vendas.db", "-vendas", "/d/v.csv", "-apagar", "-email-log", "a@b.example", "-adiciona-data-existente"];

        var p = ParametersServices.GetParametrosImportacaoArquivo(args);

        Assert.Equal(eTipoOperacao.ImportacaoArquivo, ParametersServices.GetTipoOperacao(args));
        Assert.Equal(("/d/vendas.db", "/d/v.csv", true, false, "a@b.example", true), (p.Banco, p.ArquivoVendas, p.Apagar, p.Cloud, p.EmailLog, p.AdicionaDataExistente));
    }

    [Fact]
    public void FormatoAntigo_ImportarEExcluir()
    {
        // In the positional form a leading "2" gives Apagar true, while "1" gives false (the next
        // assert), and -CLOUD in upper case sets Cloud.
        var p = ParametersServices.GetParametrosImportacaoArquivo(["2", "/d/vendas.db", "/d/v.txt", "/d/log.txt", "a@b.example", "-CLOUD"]);
        Assert.Equal(("/d/vendas.db", "/d/v.txt", true, true, "/d/log.txt", "a@b.example"), (p.Banco, p.ArquivoVendas, p.Apagar, p.Cloud, p.ArquivoLog, p.EmailLog));
        Assert.False(ParametersServices.GetParametrosImportacaoArquivo(["1", "b.db", "v.txt", "log.txt"]).Apagar);

        string[] excluir = ["excluir", "/d/vendas.db", "01/02/2024", "29/02/2024", "a@b.example"];
        var e = ParametersServices.GetParametrosExclusao(excluir);
        Assert.Equal(eTipoOperacao.Exclusao, ParametersServices.GetTipoOperacao(excluir));
        Assert.Equal((new DateTime(2024, 2, 1), new DateTime(2024, 2, 29), "a@b.example"), (e.DataInicial, e.DataFinal, e.EmailLog));
    }

    [Fact]
    public void Erros_DeParametros()
    {
        // An unknown verb fails with a plain Exception, while a bad value inside a known verb
        // (tipo-banco 7, an ISO date) fails with ArgumentException; Assert.Throws matches the
        // exact type, not subclasses.
        Assert.Throws<Exception>(() => ParametersServices.GetTipoOperacao(["importar", "-banco", "b.db"]));
        Assert.Throws<ArgumentException>(() => ParametersServices.GetParametrosImportacaoQuery(["importar-query", "-banco", "b.db", "-query", "q.sql", "-tipo-banco", "7"]));
        Assert.Throws<ArgumentException>(() => ParametersServices.GetParametrosExclusao(["excluir", "b.db", "2024-02-01", "29/02/2024", "a@b.example"]));
        // The test assembly's own .dll is not a sales file, so the factory is expected to throw.
        Assert.Throws<Exception>(() => FonteDadosFactory.GetFonteDadosFromArquivo(typeof(ParametrosTests).Assembly.Location));
    }
}
