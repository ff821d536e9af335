using System.Data;
using Cyreren.Helpers.Datas;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Historico.LinhaDoTempo.Visualizacoes;
using Mes = Cyreren.Helpers.Datas.Mes;

namespace ValraRen.Tests;

/// <summary>
/// The timeline table of the detailed evolution (Historico/LinhaDoTempo) on the BancoVendas file.
/// </summary>
public class LinhaDoTempoTests
{
    [Fact]
    public async Task TabelaPorClienteComTotalEMediaEntreOPrimeiroEOUltimoMesComVenda()
    {
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        IList<PeriodoCalendario> meses = Enumerable.Range(1, 6).Select(mes => (PeriodoCalendario)new Mes(mes, 2024)).ToList();

        var linhas = await RepositorioLinhaDoTempo.GetRelatorioAsync(db, eTipoSelecao.Cliente, meses, eTipoSelecao.Valor, null!);
        var tabela = await RepositorioLinhaDoTempo.GetDataTableAsync(linhas, meses, eTipoSelecao.Valor, eTipoEvolucao.PeriodoAnterior, null!);

        DataRow Linha(string nome) => tabela.Rows.Cast<DataRow>().Single(linha => (string)linha["EntidadeNome"] == nome);
        // Alfa sold in January, March and May: the average spans those five months, zeros included.
        Assert.Equal(300d, Convert.ToDouble(Linha("Alfa")["Total"]));
        Assert.Equal(60d, Convert.ToDouble(Linha("Alfa")["Média"]));
        // Beta sold in January and February only.
        Assert.Equal(400d, Convert.ToDouble(Linha("Beta")["Total"]));
        Assert.Equal(200d, Convert.ToDouble(Linha("Beta")["Média"]));
    }
}
