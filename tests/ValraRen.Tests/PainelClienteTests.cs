using Cyreren.Helpers.Datas;
using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Paineis.PainelCliente;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Tests;

/// <summary>
/// What the client side panel of the reports shows, over the small sales file of BancoVendas.
/// </summary>
public class PainelClienteTests
{
    [Fact]
    public async Task PainelMostraCadastroAtividadeUltimaCompraETotaisDosClientesSelecionados()
    {
        var db = await Database.GetVirtualDatabase(BancoVendas.Cria(), "", null!, [], null!);
        await db.AplicaPeriodoAsync(new Periodo(new DateOnly(2024, 1, 1), new DateOnly(2024, 12, 20)));
        var configuracoes = new ConfiguracoesAtividade { MesesParaSeTornarInativo = 6, MesesParaSeTornarQuaseInativo = 3, MesesConsideradoNovo = 2 };

        // Beta alone: bought in January and February (200 each), inactive by December.
        var beta = PainelClienteDados.Carrega(db, [2], configuracoes, false);
        Assert.Equal(("Beta", "Campinas", "Estado 1"), (beta.Titulo, beta.Cidade, beta.Estado));
        Assert.Equal((eTipoAtividade.Inativo, new DateOnly(2024, 1, 15)), (beta.Atividade!.TipoAtividade, beta.Atividade.PrimeiraVenda));
        Assert.NotNull(beta.Avaliacao);
        Assert.Equal((new DateOnly(2024, 2, 15), 200m), (beta.UltimaVenda!.Emissao, beta.ValorUltimaVenda));
        Assert.Equal(400d, beta.Totais.Single(t => t.Elemento.TipoElemento == eTipoSelecao.Valor).Valor);

        // Alfa and Beta: no single client's register, the last purchase of either, the sum of both.
        var dois = PainelClienteDados.Carrega(db, [1, 2], configuracoes, false);
        Assert.Null(dois.Cliente);
        Assert.Equal("2 clientes", dois.Titulo);
        Assert.Equal((new DateOnly(2024, 12, 20), 100m), (dois.UltimaVenda!.Emissao, dois.ValorUltimaVenda));
        Assert.Equal(1300d, dois.Totais.Single(t => t.Elemento.TipoElemento == eTipoSelecao.Valor).Valor);
        Assert.Equal(20d, dois.Totais.Single(t => t.Elemento.TipoElemento == eTipoSelecao.Quantidade).Valor);
    }
}
