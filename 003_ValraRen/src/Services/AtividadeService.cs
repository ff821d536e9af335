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

    /// <summary>
    /// The state of every entity at the end of each period.
    /// </summary>
    public static Dictionary<Periodo, List<ElementoTipoAtividade>> GetAtividadePorPeriodo(Database database, IElementoFiltro elemento,
        List<Periodo> periodos, ConfiguracoesAtividade configuracoes) =>
        periodos.ToDictionary(periodo => periodo,
                              periodo => GetAtividadeNaData(elemento, periodo.Final, database.PeriodoSelecionado, database.PeriodoPermitido, configuracoes, false).ToList());

    /// <summary>
    /// The changes of state of every entity that fall in the selected period, worked out from its
    /// sale dates in the allowed period: new on the first purchase; almost inactive and inactive
    /// when those months pass without a purchase; recovered on a purchase after an inactive gap.
    /// </summary>
    public static Task<List<AtividadeHistoricoEntidade>> GetHistoricoElementoAsync(Periodo periodoPermitido, Periodo periodoSelecionado,
        IElementoFiltro elemento, ConfiguracoesAtividade configuracoes, bool desconsiderarDevolucoes, IProgress<double>? progresso = null,
        CancellationToken cancellationToken = default) => Task.Run(() =>
    {
#pragma warning disable CS0612, CS0618
        var vendasPorEntidade = elemento.GetVendasPorEntidade(periodoPermitido.Inicial, periodoPermitido.Final, false).ToList();
#pragma warning restore CS0612, CS0618
        var historico = new List<AtividadeHistoricoEntidade>();

        for (int i = 0; i < vendasPorEntidade.Count; i++)
        {
            cancellationToken.ThrowIfCancellationRequested();
            var (entidade, vendas) = (vendasPorEntidade[i].Key, vendasPorEntidade[i].Value);
            var datas = vendas.Where(venda => !(desconsiderarDevolucoes && venda.Devolucao)).Select(venda => venda.Emissao).Distinct().Order().ToList();
            if (datas.Count == 0) continue;

            historico.Add(new(entidade.ID, datas[0], eTipoAtividade.Novo));
            for (int j = 0; j < datas.Count; j++)
            {
                // Up to the next purchase, or the end of the data for the last one.
                var proxima = j + 1 < datas.Count ? datas[j + 1] : periodoPermitido.Final.AddDays(1);
                var quaseInativo = datas[j].AddMonths(configuracoes.MesesParaSeTornarQuaseInativo);
                var inativo = datas[j].AddMonths(configuracoes.MesesParaSeTornarInativo);
                if (quaseInativo < proxima) historico.Add(new(entidade.ID, quaseInativo, eTipoAtividade.QuaseInativo));
                if (inativo < proxima) historico.Add(new(entidade.ID, inativo, eTipoAtividade.Inativo));
                if (j + 1 < datas.Count && datas[j] <= proxima.AddMonths(-configuracoes.MesesParaSeTornarInativo))
                    historico.Add(new(entidade.ID, proxima, eTipoAtividade.Recuperado));
            }
            progresso?.Report((i + 1d) / vendasPorEntidade.Count);
        }

        return historico.Where(x => x.Data >= periodoSelecionado.Inicial && x.Data <= periodoSelecionado.Final)
                        .OrderBy(x => x.Data)
                        .ToList();
    }, cancellationToken);

    public class ClientesAbertosOptions
    {
        /// <summary>Uses every sale of the file, not only the filtered ones.</summary>
        public bool IgnorarFiltros { get; init; }
        public bool IgnorarDevolucoes { get; init; }
    }

    /// <summary>
    /// The customers whose first purchase falls in the period.
    /// </summary>
    public static IEnumerable<VirtualDatabase.DataModel.Cliente> ClientesAbertos(Database database, Periodo periodo, ClientesAbertosOptions opcoes)
    {
        var vendas = opcoes.IgnorarFiltros ? database.TodasVendas : database.VendasForaPeriodo;
        var clientes = opcoes.IgnorarFiltros ? database.TodosClientes : database.ClientesForaPeriodo;
        var primeiraCompra = vendas.Where(venda => !(opcoes.IgnorarDevolucoes && venda.Devolucao))
                                   .GroupBy(venda => venda.ClienteID)
                                   .ToDictionary(g => g.Key, g => g.Min(venda => venda.Emissao));

        return clientes.Where(cliente => primeiraCompra.TryGetValue(cliente.ID, out var data) && data >= periodo.Inicial && data <= periodo.Final)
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
