/*
 * Builds the loss-risk list. Customers whose latest sale falls after a cutoff taken from a
 * preference are scored by ChanceDePerdaServices, then joined with their sales, sale items and
 * representatives. The rows are grouped per customer and reduced to dates, totals and a loss
 * level. Only rows at level Alto or MuitoAlto are returned.
 */
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using static ValraRen.Services.ChanceDePerdaServices;

namespace ValraRen.Views.Modulos.AberturasEPerdas.RiscoDePerda;

public class ItemListaRiscoDePerda
{
    [PesquisavelNaView]
    public string Cliente { get; init; } = string.Empty;
    public int ClienteID { get; init; }
    public float? ChancePerda { get; init; }
    public ChancePerdaNivel ChancePerdaNivel { get; init; }
    public DateOnly DataUltimaVenda { get; init; }
    public int DiasUltimaVenda { get; init; }
    [PesquisavelNaView]
    public string UltimoRepresentante { get; init; } = string.Empty;
    public decimal ValorMedioMensal { get; init; }
    public decimal ValorTotal { get; init; }
    public int DiasInatividade { get; init; }
    public string DiasInatividadeDescricao { get; init; } = string.Empty;
    public bool Visivel { get; set; }

    /// <summary>
    /// The customer ID array is built at once, but the join chain uses deferred LINQ operators, so
    /// each enumeration of the result runs it again against virtualDatabase.
    /// </summary>
    public static IEnumerable<ItemListaRiscoDePerda> Lista(Database virtualDatabase)
    {
        // Only these two levels pass the final Where; rows at lower levels are built and then
        // discarded.
        var niveisExibidos = new[] { ChancePerdaNivel.Alto, ChancePerdaNivel.MuitoAlto };
        var dataInatividade = GetDataInatividade();

        // Inner joins drop scored customers with no matching sale, sale item or representative,
        // and entries without Percentual are removed before GetNivel reads its Value. Each grouped
        // row is one sale item, so sums add item values, while Min and Max of Emissao ignore the
        // repeats. ValorMedioMensal is zero when DiasAte from first to last sale is under 60.
        // UltimoRepresentante comes from the first row dated on the last sale day. DiasInatividade
        // is one less than DiasAte from the cutoff, and only exactly 1 gives the singular text.
        return ChanceDePerdaServices.GetClientesChancePerda(GetClientesInativosComVendas(dataInatividade, virtualDatabase), virtualDatabase)
        .Join(virtualDatabase.ClientesForaPeriodo, chancePerda => chancePerda.Key, cliente => cliente.ID, (chancePerda, cliente) => new { chancePerda, cliente })
        .Join(virtualDatabase.VendasForaPeriodo, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a, venda })
        .Join(virtualDatabase.VendasProdutoForaPeriodo, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
        .Join(virtualDatabase.RepresentantesForaPeriodo, a => a.a.venda.RepresentanteID, representante => representante.ID, (a, representante) => new { a, representante })
        .Where(a => a.a.a.a.chancePerda.Value.Percentual.HasValue)
        .GroupBy(a => new { a.a.a.a.cliente, a.a.a.a.chancePerda }, a => new { a.a.vendaProduto, a.a.a.venda, a.representante })
        .Select(g => new { g, dataPrimeiraVenda = g.Min(x => x.venda.Emissao) })
        .Select(a => new { a, dataUltimaVenda = a.g.Max(x => x.venda.Emissao) })
        .Select(a => new { a, diasInatividade = dataInatividade.DiasAte(a.dataUltimaVenda) - 1 })
        .Select(a => new ItemListaRiscoDePerda()
        {
            ClienteID = a.a.a.g.Key.cliente.ID,
            Cliente = a.a.a.g.Key.cliente.Nome,
            DataUltimaVenda = a.a.dataUltimaVenda,
            DiasUltimaVenda = virtualDatabase.DataFinalSelecionada.Subtract(a.a.dataUltimaVenda).Days,
            ChancePerda = a.a.a.g.Key.chancePerda.Value.Percentual,
            ChancePerdaNivel = ChanceDePerdaServices.GetNivel(a.a.a.g.Key.chancePerda.Value.Percentual.Value),
            UltimoRepresentante = a.a.a.g.FirstOrDefault(x => x.venda.Emissao == a.a.dataUltimaVenda)?.representante.Nome ?? "",
            ValorMedioMensal = a.a.a.dataPrimeiraVenda.DiasAte(a.a.dataUltimaVenda) < 60 ? 0 : CalculadoraKPI.ValorMedioPorMes(a.a.a.g.Sum(x => x.vendaProduto.Valor), a.a.a.g.Min(x => x.venda.Emissao), a.a.dataUltimaVenda),
            ValorTotal = a.a.a.g.Sum(x => x.vendaProduto.Valor),
            DiasInatividade = a.diasInatividade,
            DiasInatividadeDescricao = a.diasInatividade == 1 ? "1 dia" : $"{a.diasInatividade} dias",
            Visivel = true
        })
        .Where(x => niveisExibidos.Contains(x.ChancePerdaNivel));

        // Moves the allowed period's final day back by the preference's inactive-month count; with
        // 6, the cutoff lands six months earlier, and AddMonths clamps the day when the target
        // month is shorter.
        DateOnly GetDataInatividade()
        {
            var mesesInatividade = Preferencias.GetPreferencias().Atividade_MesesInativo;

            return virtualDatabase.PeriodoPermitido.Final.AddMonths(-1 * mesesInatividade);
        }

        // Returns the IDs of customers whose most recent sale is strictly later than the cutoff;
        // customers with no sales never appear because of the inner join.
        int[] GetClientesInativosComVendas(DateOnly dataInatividade, Database virtualDatabase)
        {
            return virtualDatabase.ClientesForaPeriodo
            .Join(virtualDatabase.VendasForaPeriodo, cliente => cliente.ID, venda => venda.ClienteID, (cliente, venda) => new { cliente, venda })
            .GroupBy(a => a.cliente, a => a.venda)
            .Where(g => g.Max(x => x.Emissao) > dataInatividade)
            .Select(g => g.Key.ID)
            .ToArray();
        }
    }
}
