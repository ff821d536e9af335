using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

/// <summary>
/// Tipo da Operação na Venda
/// </summary>
public class TipoOperacao : Entidade
{
    /// <summary>
    /// Tipo da Entidade
    /// </summary>
    public override eTipo Tipo => eTipo.TiposOperacao;

    /// <summary>
    /// Lista dos Tipos de Operação filtrados
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.TiposOperacoes;

    /// <summary>
    /// Lista de Todas os Tipos de Operações
    /// </summary>
    /// <param name="virtualDatabase">Database Virtual</param>
    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodosTiposOperacoes;

    /// <summary>
    /// Lista das VendasProduto<EntidadeVendaProduto/> com as Vendas inseridas
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="apenasFiltrados">Se TRUE, apenas os resultados filtrados serão considerados</param>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase,
        bool apenasFiltrados)
    {
        // The query is built inside Task.Run but is deferred. It executes when the caller
        // enumerates it.
        return await Task.Run(() =>
        {
            // The operation type belongs to the sale, not to the product, so each line is joined
            // to its sale first. Inner joins drop a line whose sale, or whose sale's operation
            // type, is missing from the chosen list.
            var lista1 = from vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                         join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on vendasProdutos.VendaID equals vendas.ID
                         select new { vendasProdutos, vendas };

            return from a in lista1
                   join tipoOperacao in (apenasFiltrados ? virtualDatabase.TiposOperacoes : virtualDatabase.TodosTiposOperacoes) on
                   a.vendas.TipoOperacaoID equals tipoOperacao.ID
                   select new EntidadeVendaProduto
                   {
                       // A new TipoOperacao is created for each row with only ID and Nome, so the
                       // visibility flags keep their defaults.
                       Entidade = new TipoOperacao
                       {
                           ID = tipoOperacao.ID,
                           Nome = tipoOperacao.Nome,
                       },
                       VendaProduto = a.vendasProdutos
                   };
        });
    }

    /// <summary>
    /// Lista das VendasProduto<EntidadeVendaProduto/> com as Vendas inseridas, dentro do periodo
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="apenasFiltrados">Se TRUE, apenas os resultados filtrados serão considerados</param>
    /// <param name="inicio">Filtro de Data Inicial</param>
    /// <param name="fim">Filtro de Data Final</param>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase,
        bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        // The query is deferred the same way as in the overload without dates.
        return await Task.Run(() =>
        {
            // The sale is already joined here, so the date test below needs no extra join, unlike
            // Subgrupo.
            var lista1 = from vendasProdutos in (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto)
                         join vendas in (apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas) on vendasProdutos.VendaID equals vendas.ID
                         select new { vendasProdutos, vendas };

            var lista2 = from a in lista1
                         join tipoOperacao in (apenasFiltrados ? virtualDatabase.TiposOperacoes : virtualDatabase.TodosTiposOperacoes) on a.vendas.TipoOperacaoID equals tipoOperacao.ID
                         select new { a, tipoOperacao };

            // Both ends are inclusive: a sale issued exactly on inicio or on fim is kept. If
            // inicio is later than fim, the result is empty.
            var lista3 = from a in lista2
                         where a.a.vendas.Emissao >= inicio && a.a.vendas.Emissao <= fim
                         select a;

            return from a in lista3
                   select new EntidadeVendaProduto
                   {
                       // Only ID and Nome are copied into the result.
                       Entidade = new TipoOperacao
                       {
                           ID = a.tipoOperacao.ID,
                           Nome = a.tipoOperacao.Nome
                       },
                       VendaProduto = a.a.vendasProdutos
                   };
        });
    }

    /// <summary>
    /// Lista das VendasProduto<EntidadeVendaProduto/> com as Vendas inseridas. ( Método Otimizado )
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="vendas">Lista de Vendas</param>
    /// <param name="vendasProdutos">Lista de VendasProdutos</param>
    /// <param name="apenasFiltrados">Se TRUE, apenas os resultados filtrados serão considerados</param>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        // Realiza os joins
        var lista1 = from tipoOperacao in (apenasFiltrados ? virtualDatabase.TiposOperacoes : virtualDatabase.TodosTiposOperacoes)
                     join venda in vendas
                     on tipoOperacao.ID equals venda.TipoOperacaoID
                     select new { tipoOperacao, venda };

        // Each sale in vendas with a known operation type is matched to its lines in
        // vendasProdutos. A line whose sale is not in vendas is left out, and a duplicated sale
        // duplicates its lines.
        return from a in lista1
               join vendaProduto in vendasProdutos
               on a.venda.ID equals vendaProduto.VendaID
               select new EntidadeVendaProduto
               {
                   // This holds the shared instance from the operation type list, not a copy.
                   Entidade = a.tipoOperacao,
                   VendaProduto = vendaProduto
               };
    }

    /// <summary>
    /// Lista das Entidades presentes no VendaProduto informado
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="vendasProduto">Lista de VendasProduto a verificar</param>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        // Primeira junção: VendaProduto -> Venda
        var lista1 = vendasProduto.Join(virtualDatabase.TodasVendas, // Acessando a lista completa de vendas
                                        vp => vp.VendaID, // Chave de junção para VendaProduto
                                        v => v.ID, // Chave de junção para Venda
                                        (vp, v) => new { vp, v });

        // Segunda junção: (VendaProduto, Venda) -> TipoOperacao
        var lista2 = lista1.Join(virtualDatabase.TodosTiposOperacoes, // Acessando todos os tipos de operação
                                 a => a.v.TipoOperacaoID, // Chave de junção para Venda
                                 tipoOperacao => tipoOperacao.ID, // Chave de junção para TipoOperacao
                                 (a, tipoOperacao) => tipoOperacao);

        // Remove duplicatas e retorna o resultado
        return lista2.Distinct();
    }

    /// <summary>
    /// Realiza um clone da Entidade
    /// </summary>
    public override Entidade Clone() => new TipoOperacao()
    {
        ID = this.ID,
        Nome = this.Nome,
        Visivel = this.Visivel,
        VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
    };

    /// <summary>
    /// Lista das Entidades presentes no VendaProduto informado
    /// </summary>
    /// <param name="virtualDatabase">Database virtual</param>
    /// <param name="vendasProduto">Lista de VendasProduto a verificar</param>
    /// <param name="vendas">Lista de Vendas a verificar</param>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        // Only the vendas argument is read here. The operation types come from the sales directly,
        // through the full list, whatever the filter state.
        var lista1 = vendas.Join(virtualDatabase.TodosTiposOperacoes, // Acessando todos os tipos de operação
                                        v => v.TipoOperacaoID, // Chave de junção para Venda
                                        tipoOperacao => tipoOperacao.ID, // Chave de junção para TipoOperacao
                                        (v, tipoOperacao) => tipoOperacao);

        // Remove duplicatas e retorna o resultado
        return lista1.Distinct();
    }
}
