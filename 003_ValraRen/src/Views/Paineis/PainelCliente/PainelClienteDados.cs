using Cyreren.Helpers;
using Cyreren.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;

namespace ValraRen.Views.Paineis.PainelCliente;

/// <summary>
/// What the client side panel shows of the clients selected in a report, from the report's loaded
/// database: with one client its register data, its activity on the selected end date (as the
/// client reports work it out), its RFV rating and its first purchase; for all of them the last
/// purchase and the totals of the value elements (as an order's details total them) over their
/// sales of the period. No WPF type: the panel turns the totals into ItemValor.
/// </summary>
public class PainelClienteDados
{
    public record Total(IElemento Elemento, double Valor, string ValorFormatado);

    public int Quantidade { get; private init; }
    public Cliente? Cliente { get; private init; }
    public string Titulo { get; private init; } = "";
    public string Cnpj { get; private init; } = "";
    public string Cidade { get; private init; } = "";
    public string Estado { get; private init; } = "";
    public ElementoTipoAtividade? Atividade { get; private init; }
    public Avaliacao? Avaliacao { get; private init; }
    public Venda? UltimaVenda { get; private init; }
    public decimal ValorUltimaVenda { get; private init; }
    public string DescricaoUltimaVenda { get; private init; } = "";
    public string RepresentanteUltimaVenda { get; private init; } = "";
    public List<Total> Totais { get; private init; } = [];

    public static PainelClienteDados Carrega(Database database, IReadOnlyCollection<int> clientesIDs,
        ConfiguracoesAtividade configuracoes, bool desconsiderarDevolucoes)
    {
        var ids = clientesIDs.ToHashSet();
        var clientes = database.TodosClientes.Where(cliente => ids.Contains(cliente.ID)).OrderBy(cliente => cliente.Nome).ToList();
        var cliente = clientes.Count == 1 ? clientes[0] : null;

        var vendas = database.Vendas.Where(venda => ids.Contains(venda.ClienteID)).ToList();
        var idsVendas = vendas.Select(venda => venda.ID).ToHashSet();
        var vendasProduto = database.VendasProduto.Where(item => idsVendas.Contains(item.VendaID)).ToList();

        // The latest sale; on one date the highest ID, as the client tooltip picks it.
        var ultimaVenda = vendas.OrderBy(venda => venda.Emissao).ThenBy(venda => venda.ID).LastOrDefault();

        var totais = ElementoFactory.GetElementos(database)
            .Where(elemento => elemento.PossuiAcesso && elemento.CategoriaElemento is eCategoriaElemento.Valor or eCategoriaElemento.Quantidade or eCategoriaElemento.KPIVendas)
            .Select(elemento => (elemento, valor: elemento.GetTotal(vendas, vendasProduto)))
            .Select(x => new Total(x.elemento, x.valor, x.elemento.FormatoTotal(x.valor)))
            .Where(total => !string.IsNullOrWhiteSpace(total.ValorFormatado))
            .ToList();

        ElementoTipoAtividade? atividade = null;
        Avaliacao? avaliacao = null;
        string cidade = "", estado = "";
        if (cliente != null)
        {
            atividade = AtividadeService.GetAtividadeNaData(new Model.Elemento.Cliente(database), database.DataFinalSelecionada,
                    database.PeriodoSelecionado, database.PeriodoPermitido, configuracoes, desconsiderarDevolucoes)
                .FirstOrDefault(x => x.ElementoID == cliente.ID);
            // The rating measures the client's purchases, so a client that never bought has none.
            if (database.TodasVendas.Any(venda => venda.ClienteID == cliente.ID))
                avaliacao = AvaliacaoRFVService.GetFromCliente(cliente.ID, database, configuracoes);
            var cidadeCliente = database.TodasCidades.FirstOrDefault(x => x.ID == cliente.CidadeID);
            cidade = cidadeCliente?.Nome ?? "";
            estado = database.TodosEstados.FirstOrDefault(x => x.ID == cidadeCliente?.EstadoID)?.Nome ?? "";
        }

        return new PainelClienteDados
        {
            Quantidade = clientes.Count,
            Cliente = cliente,
            Titulo = cliente?.Nome ?? $"{clientes.Count} clientes",
            Cnpj = cliente == null ? "" : Cliente.GetCnpjFormatado(cliente.CnpjTotal ?? ""),
            Cidade = cidade,
            Estado = estado,
            Atividade = atividade,
            Avaliacao = avaliacao,
            UltimaVenda = ultimaVenda,
            ValorUltimaVenda = ultimaVenda == null ? 0 : vendasProduto.Where(item => item.VendaID == ultimaVenda.ID).Sum(item => item.Valor),
            DescricaoUltimaVenda = ultimaVenda == null ? "" : DateTimeHelpers.GetEllapsedTimeDescription(ultimaVenda.Emissao),
            RepresentanteUltimaVenda = ultimaVenda == null ? "" : database.TodosRepresentantes.FirstOrDefault(x => x.ID == ultimaVenda.RepresentanteID)?.Nome ?? "",
            Totais = totais,
        };
    }
}
