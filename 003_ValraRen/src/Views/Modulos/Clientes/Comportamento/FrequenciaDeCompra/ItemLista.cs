/*
 * Builds a per-client purchase-frequency list for a view. Frequency figures come from
 * FrequenciaService and are joined with clients, sales, sale items and representatives. The rows
 * are grouped per client to get totals, the first and last sale dates and the representative on
 * the last sale. Each row's FrequenciaNivel is then derived from where its frequency falls between
 * the smallest and largest frequency in the list.
 */
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra;

public class ItemLista
{
    [PesquisavelNaView]
    public string Cliente { get; init; } = string.Empty;
    public int ClienteID { get; init; }
    public int Frequencia { get; init; }
    [PesquisavelNaView]
    public string UltimoRepresentante { get; init; } = string.Empty;
    /// <summary>
    /// Settable, unlike most members, because Lista overwrites it after every row has been built.
    /// </summary>
    public eFrequenciaNivel FrequenciaNivel { get; set; }
    public int DiasComCompras { get; init; }
    /// <summary>
    /// Zero when the client's first and last sale are fewer than 60 days apart.
    /// </summary>
    public decimal ValorMedioMensal { get; init; }
    public decimal ValorTotal { get; init; }
    public bool Visivel { get; set; }

    /// <summary>
    /// Each client left after the service's minimum-days and minimum-daily-value filters becomes at
    /// most one row.
    /// </summary>
    public static List<ItemLista> Lista(Database virtualDatabase, int minimoDiasComCompras, decimal valorMinimoDia, bool desconsiderarDevolucoes)
    {
        // The caller's flag is inverted here: desconsiderarDevolucoes = true sets
        // ContarDevolucoesComoVendas = false.
        var frequenciaClientes = FrequenciaService.GetFrequenciaCompraClientesEmDias(
            virtualDatabase,
            new FrequenciaService.FrequenciaCompraClientesEmDiasOptions
            {
                ValorMinimoDia = valorMinimoDia,
                NumeroMinimoDeDiasComCompras = minimoDiasComCompras,
                ContarDevolucoesComoVendas = !desconsiderarDevolucoes
            }
        );

        // The joins are inner joins, so a client drops out if it has no sale, no sale item, or
        // only sales whose RepresentanteID matches no representative. ValorTotal sums every
        // sale-item value in the group. UltimoRepresentante takes the first item dated on the
        // latest emission date and falls back to "". The Alta level set here is only a
        // placeholder.
        var model = frequenciaClientes
            .Join(
                virtualDatabase.Clientes,
                frequenciaCliente => frequenciaCliente.ClienteID,
                cliente => cliente.ID,
                (frequenciaCliente, cliente) => new
                {
                    frequenciaCliente,
                    cliente
                }
            )
            .Join(
                virtualDatabase.Vendas,
                a => a.cliente.ID,
                venda => venda.ClienteID,
                (a, venda) => new
                {
                    a,
                    venda
                }
            )
            .Join(
                virtualDatabase.VendasProduto,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new
                {
                    a,
                    vendaProduto
                }
            )
            .Join(
                virtualDatabase.Representantes,
                a => a.a.venda.RepresentanteID,
                representante => representante.ID,
                (a, representante) => new
                {
                    a,
                    representante
                }
            )
            .GroupBy(
                x => new
                {
                    x.a.a.a.cliente,
                    x.a.a.a.frequenciaCliente
                },
                x => new
                {
                    x.a.vendaProduto,
                    x.a.a.venda,
                    x.representante
                })
            .Select(g => new
            {
                g,
                dataPrimeiraVenda = g.Min(x => x.venda.Emissao)
            })
            .Select(a => new
            {
                g = a,
                dataUltimaVenda = a.g.Max(x => x.venda.Emissao)
            })
            .Select(a => new ItemLista
            {
                ClienteID = a.g.g.Key.cliente.ID,
                Cliente = a.g.g.Key.cliente.Nome,
                Frequencia = Convert.ToInt32(a.g.g.Key.frequenciaCliente.Frequencia),
                FrequenciaNivel = eFrequenciaNivel.Alta,
                DiasComCompras = a.g.g.Key.frequenciaCliente.Dias,
                UltimoRepresentante = a.g.g.FirstOrDefault(x => x.venda.Emissao == a.dataUltimaVenda)?.representante.Nome ?? "",
                ValorMedioMensal = a.g.dataPrimeiraVenda.DiasAte(a.dataUltimaVenda) < 60 ? 0 : CalculadoraKPI.ValorMedioPorMes(a.g.g.Sum(x => x.vendaProduto.Valor), a.g.g.Min(x => x.venda.Emissao), a.dataUltimaVenda),
                ValorTotal = a.g.g.Sum(x => x.vendaProduto.Valor),
                Visivel = true
            })
            .ToList();

        // Needed because Min and Max throw on an empty sequence.
        if (model.Count == 0)
            return new List<ItemLista>(); 

        // These two bounds are recomputed on each call, so a row's level is relative to the other
        // rows in this list and not to a fixed scale.
        var menorFrequencia = model.Min(x => x.Frequencia);
        var maiorFrequencia = model.Max(x => x.Frequencia);

        return model
            .Select(itemLista =>
            {
                // The row's frequency is split into one of 5 bands between the list's minimum and
                // maximum, and the band number is cast to eFrequenciaNivel.
                itemLista.FrequenciaNivel = (eFrequenciaNivel) MathHelpers.GetParcela(itemLista.Frequencia, menorFrequencia, maiorFrequencia, 5);
                // The items are mutated in place and returned, so the new list holds the same
                // objects as model.
                return itemLista;
            })
            .ToList();
    }
}
