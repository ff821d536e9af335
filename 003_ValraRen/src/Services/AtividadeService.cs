using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Services;

/// <summary>
/// Activity state of each entity of an element on a date, from its sales up to that date:
/// inactive after MesesParaSeTornarInativo months without a purchase, new while the first
/// purchase is less than MesesConsideradoNovo months old, recovered when it bought again after an
/// inactive gap, almost inactive after MesesParaSeTornarQuaseInativo months without a purchase,
/// active otherwise; an entity with no sale up to the date never bought.
/// </summary>
public static class AtividadeService
{
    public static IEnumerable<ElementoTipoAtividade> GetAtividadeNaData(IElementoFiltro elemento, DateOnly data, Periodo periodoSelecionado,
        Periodo periodoPermitido, ConfiguracoesAtividade configuracoes, bool desconsiderarDevolucoes)
    {
        ArgumentNullException.ThrowIfNull(elemento);
        ArgumentNullException.ThrowIfNull(configuracoes);

#pragma warning disable CS0612, CS0618
        var vendasPorEntidade = elemento.GetVendasPorEntidade(periodoPermitido.Inicial, data, false);
#pragma warning restore CS0612, CS0618

        return elemento.GetEntidades(false)
                       .Select(entidade => GetAtividade(entidade.ID,
                                                        vendasPorEntidade.TryGetValue(entidade, out var vendas) ? vendas : [],
                                                        data, configuracoes, desconsiderarDevolucoes))
                       .ToList();
    }

    public static IEnumerable<ElementoTipoAtividade> GetAtividadeNaData(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos,
        IElementoFiltro elemento, ConfiguracoesAtividade configuracoes, DateOnly data, bool desconsiderarDevolucoes)
    {
        ArgumentNullException.ThrowIfNull(elemento);
        ArgumentNullException.ThrowIfNull(configuracoes);

        return elemento.GetVendasPorEntidade(vendas, vendasProdutos)
                       .Select(x => GetAtividade(x.Key.ID, x.Value.Where(venda => venda.Emissao <= data), data, configuracoes, desconsiderarDevolucoes))
                       .ToList();
    }

    static ElementoTipoAtividade GetAtividade(int elementoID, IEnumerable<Venda> vendas, DateOnly data, ConfiguracoesAtividade configuracoes,
        bool desconsiderarDevolucoes)
    {
        var datas = vendas.Where(venda => !(desconsiderarDevolucoes && venda.Devolucao))
                          .Select(venda => venda.Emissao)
                          .Distinct()
                          .OrderByDescending(x => x)
                          .ToList();

        if (datas.Count == 0)
            return new ElementoTipoAtividade { ElementoID = elementoID, TipoAtividade = eTipoAtividade.NaoComprou, Status = eTipoAtividade.NaoComprou.GetDescription() };

        var ultimaVenda = datas[0];
        var penultimaVenda = datas.Count > 1 ? datas[1] : default;
        var primeiraVenda = datas[^1];

        eTipoAtividade tipo;
        if (ultimaVenda <= data.AddMonths(-configuracoes.MesesParaSeTornarInativo))
            tipo = eTipoAtividade.Inativo;
        else if (primeiraVenda > data.AddMonths(-configuracoes.MesesConsideradoNovo))
            tipo = eTipoAtividade.Novo;
        else if (datas.Count > 1 && penultimaVenda <= ultimaVenda.AddMonths(-configuracoes.MesesParaSeTornarInativo))
            tipo = eTipoAtividade.Recuperado;
        else if (ultimaVenda <= data.AddMonths(-configuracoes.MesesParaSeTornarQuaseInativo))
            tipo = eTipoAtividade.QuaseInativo;
        else
            tipo = eTipoAtividade.Ativo;

        return new ElementoTipoAtividade
        {
            ElementoID = elementoID,
            TipoAtividade = tipo,
            PrimeiraVenda = primeiraVenda,
            PenultimaVenda = penultimaVenda,
            UltimaVenda = ultimaVenda,
            Status = tipo.GetDescription()
        };
    }
}
