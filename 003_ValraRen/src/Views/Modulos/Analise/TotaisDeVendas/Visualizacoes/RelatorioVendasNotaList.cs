/*
 * Builds a per-invoice sales report from the in-memory Database. Lista joins each product line of
 * a sale to the sale and its lookup tables, groups the lines by sale, and returns one
 * RelatorioVendasNotaList per sale. Each row carries summed measures and each sum's share of the
 * grand total over all product lines. The grand totals are computed once per call, before the
 * query, and the query's lambdas read them when the returned sequence is enumerated.
 */
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using System.ComponentModel.DataAnnotations;
using System.Runtime.CompilerServices;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    /// <summary>
    /// One row per sale. Its names come from the group key, its measures are sums over the sale's
    /// product lines, and each Percentual field holds that sum as a percentage on a 0–100 scale of
    /// the matching grand total.
    /// </summary>
    public class RelatorioVendasNotaList
    {
        /// <summary>
        /// The sale's ID, copied from the group key. Because the key includes it, two sales with
        /// the same Nota and the same names still produce separate rows.
        /// </summary>
        public int VendaID { get; init; }

        public string Nota { get; init; } = string.Empty;
        public string Filial { get; init; } = string.Empty;
        public string Regiao { get; init; } = string.Empty;
        public string Canal { get; init; } = string.Empty;
        public string Segmento { get; init; } = string.Empty;
        public string Cliente { get; init; } = string.Empty;
        public string Coringa { get; init; } = string.Empty;
        public string Campo1 { get; init; } = string.Empty;
        public string Campo2 { get; init; } = string.Empty;
        public string Campo3 { get; init; } = string.Empty;
        public string Campo4 { get; init; } = string.Empty;
        public string Campo5 { get; init; } = string.Empty;
        /// <summary>
        /// The only settable property. Lista never assigns it, so every row it builds starts as
        /// true and can be toggled later without rebuilding the row.
        /// </summary>
        public bool Visivel { get; set; } = true;
        public string Gerente { get; init; } = string.Empty;
        public string Representante { get; init; } = string.Empty;

        public decimal Valor { get; init; }
        /// <summary>
        /// The sale's value as a percentage of the grand value total; a sale worth 250 out of 1000
        /// gives 25. It is 0 when that total is 0, which includes the case where the database has
        /// no value column.
        /// </summary>
        public float ValorPercentual { get; init; }

        public decimal Rentabilidade { get; init; }
        public float RentabilidadePercentual { get; init; }

        /// <summary>
        /// The number of product lines grouped under the sale, not the sum of their quantities.
        /// </summary>
        public int Itens { get; init; }

        /// <summary>
        /// Always summed, with no Possui flag to switch it off, unlike the other measures.
        /// </summary>
        public double Quantidade { get; init; }
        /// <summary>
        /// For double measures the ratio is divided in double and then cast to float. For decimal
        /// measures it is divided in decimal first. In both cases the result is multiplied by 100
        /// afterwards.
        /// </summary>
        public float QuantidadePercentual { get; init; }

        public double Litros { get; init; }
        public float LitrosPercentual { get; init; }

        public double Quilos { get; init; }
        public float QuilosPercentual { get; init; }

        public double Metros { get; init; }
        public float MetrosPercentual { get; init; }

        public decimal Valor1 { get; init; }
        public float Valor1Percentual { get; init; }

        public decimal Valor2 { get; init; }
        public float Valor2Percentual { get; init; }

        public decimal Valor3 { get; init; }
        public float Valor3Percentual { get; init; }

        public decimal Valor4 { get; init; }
        public float Valor4Percentual { get; init; }

        public decimal Valor5 { get; init; }
        public float Valor5Percentual { get; init; }

        /// <summary>
        /// A plain ratio of Rentabilidade to Valor, not multiplied by 100 like the Percentual
        /// fields; 50 over 250 gives 0.2. It is 0 when the summed value is 0, which also happens
        /// when the value total was switched off.
        /// </summary>
        public float Margem { get; init; }
        /// <summary>
        /// The summed value divided by the summed quantity, with the quantity converted to decimal;
        /// 250 over 4 gives 62.5. It is 0 when the quantity is 0.
        /// </summary>
        public decimal PrecoMedioProduto { get; init; }

        public int ClienteID { get; init; }

        public DateOnly Emissao { get; init; }

        /// <summary>
        /// Copied from the sale. Return sales are listed and summed like any other sale, and their
        /// product lines also count in the grand totals.
        /// </summary>
        public bool Devolucao { get; init; }

        /// <summary>
        /// The grand totals are computed eagerly on each call, but the joined and grouped query is
        /// returned unevaluated and runs again each time the caller enumerates it. Each Join is an
        /// inner join, so a product line is left out when its sale, client, product, channel,
        /// coringa, branch, region, segment, manager, representative or any Campo ID has no match.
        /// A lookup table holding the same ID twice would repeat the line and inflate that sale's
        /// sums. Groups are ordered by Nota as strings, so "10" sorts before "9".
        /// </summary>
        public static IEnumerable<RelatorioVendasNotaList> Lista(Database virtualDatabase, IProgress<double> progresso)
        {
            var totalItens             = virtualDatabase.Vendas.Count();
            // One percent of the sale count, using integer division; 250 sales give 2. A count
            // under 100 gives 0, which the next line raises to 1 so the step is never zero.
            var incrementarACadaQuantosItens = totalItens / 100;
            if (incrementarACadaQuantosItens == 0) incrementarACadaQuantosItens = 1;
            double itensProcessados    = 0;

            // Each grand total sums every product line before any join can drop one, so a
            // Percentual column adds up to 100 only when no line is dropped. When a measure's
            // Possui flag is false its total is 0. A zero total makes the per-sale step skip that
            // sum and report 0, and makes the row's share 0 instead of dividing by zero.
            var valorTotal         = virtualDatabase.PossuiValor         ? virtualDatabase.VendasProduto.Sum(v => v.Valor) : 0;
            var rentabilidadeTotal = virtualDatabase.PossuiRentabilidade ? virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade) : 0;
            // This total has no flag, so the per-sale quantity sum always runs. Its share is 0
            // only when the summed quantity of all lines is itself 0.
            var quantidadeTotal    = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
            var litrosTotal        = virtualDatabase.PossuiLitros        ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0;
            var quilosTotal        = virtualDatabase.PossuiQuilos        ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0;
            var metrosTotal        = virtualDatabase.PossuiMetros        ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0;
            // The five generic value totals follow the same flag-or-zero pattern as the value
            // total above. Their per-sale sums and shares are therefore 0 for any Valor column the
            // database lacks.
            var valor1Total        = virtualDatabase.PossuiValor1        ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : 0;
            var valor2Total        = virtualDatabase.PossuiValor2        ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : 0;
            var valor3Total        = virtualDatabase.PossuiValor3        ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : 0;
            var valor4Total        = virtualDatabase.PossuiValor4        ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : 0;
            var valor5Total        = virtualDatabase.PossuiValor5        ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : 0;

            // Counts the sales flagged as returns across the whole Vendas table. Rows are still
            // built for those sales and carry the flag through the Devolucao field.
            var devolucao = virtualDatabase.Vendas.Count(x => x.Devolucao);

            return virtualDatabase.VendasProduto
            .Join(virtualDatabase.Vendas, vendasProduto => vendasProduto.VendaID, vendas => vendas.ID, (vendasProduto, vendas) => new { vendasProduto, vendas })
            .Join(virtualDatabase.Clientes, a => a.vendas.ClienteID, clientes => clientes.ID, (a, clientes) => new { a, clientes })
            .Join(virtualDatabase.Produtos, a => a.a.vendasProduto.ProdutoID, produtos => produtos.ID, (a, produtos) => new { a, produtos })
            .Join(virtualDatabase.Canais, a => a.a.a.vendas.CanalID, canais => canais.ID, (a, canais) => new { a, canais })
            .Join(virtualDatabase.Coringas, a => a.a.a.a.vendas.CoringaID, coringas => coringas.ID, (a, coringas) => new { a, coringas })
            .Join(virtualDatabase.Filiais, a => a.a.a.a.a.vendas.FilialID, filiais => filiais.ID, (a, filiais) => new { a, filiais })
            .Join(virtualDatabase.Regioes, a => a.a.a.a.a.a.vendas.RegiaoID, regioes => regioes.ID, (a, regioes) => new { a, regioes })
            .Join(virtualDatabase.Segmentos, a => a.a.a.a.a.a.a.vendas.SegmentoID, segmentos => segmentos.ID, (a, segmentos) => new { a, segmentos })
            .Join(virtualDatabase.Gerentes, a => a.a.a.a.a.a.a.a.vendas.GerenteID, gerentes => gerentes.ID, (a, gerentes) => new { a, gerentes })
            .Join(virtualDatabase.Representantes, a => a.a.a.a.a.a.a.a.a.vendas.RepresentanteID, representantes => representantes.ID, (a, representantes) => new { a, representantes })
            .Join(virtualDatabase.VendasCampos1, a => a.a.a.a.a.a.a.a.a.a.vendas.Campo1ID, campo1 => campo1.ID, (a, campo1) => new { a, campo1 })
            .Join(virtualDatabase.VendasCampos2, a => a.a.a.a.a.a.a.a.a.a.a.vendas.Campo2ID, campo2 => campo2.ID, (a, campo2) => new { a, campo2 })
            .Join(virtualDatabase.VendasCampos3, a => a.a.a.a.a.a.a.a.a.a.a.a.vendas.Campo3ID, campo3 => campo3.ID, (a, campo3) => new { a, campo3 })
            .Join(virtualDatabase.VendasCampos4, a => a.a.a.a.a.a.a.a.a.a.a.a.a.vendas.Campo4ID, campo4 => campo4.ID, (a, campo4) => new { a, campo4 })
            .Join(virtualDatabase.VendasCampos5, a => a.a.a.a.a.a.a.a.a.a.a.a.a.a.vendas.Campo5ID, campo5 => campo5.ID, (a, campo5) => new { a, campo5 })
            .Select(a => new
            {
                vendasProduto  = a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.vendasProduto,
                vendas         = a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.vendas,
                clientes       = a.a.a.a.a.a.a.a.a.a.a.a.a.a.clientes,
                produtos       = a.a.a.a.a.a.a.a.a.a.a.a.a.produtos,
                canais         = a.a.a.a.a.a.a.a.a.a.a.a.canais,
                coringas       = a.a.a.a.a.a.a.a.a.a.a.coringas,
                filiais        = a.a.a.a.a.a.a.a.a.a.filiais,
                regioes        = a.a.a.a.a.a.a.a.a.regioes,
                segmentos      = a.a.a.a.a.a.a.a.segmentos,
                gerentes       = a.a.a.a.a.a.a.gerentes,
                representantes = a.a.a.a.a.a.representantes,
                campo1         = a.a.a.a.a.campo1,
                campo2         = a.a.a.a.campo2,
                campo3         = a.a.a.campo3,
                campo4         = a.a.campo4,
                campo5         = a.campo5,
            })
            .GroupBy(
                    x => new
                    {
                        x.vendas.ID,
                        x.vendas.Nota,
                        Canal = x.canais.Nome,
                        Cliente = x.clientes.Nome,
                        ClienteID = x.clientes.ID,
                        Coringa = x.coringas.Nome,
                        Campo1 = x.campo1.Nome,
                        Campo2 = x.campo2.Nome,
                        Campo3 = x.campo3.Nome,
                        Campo4 = x.campo4.Nome,
                        Campo5 = x.campo5.Nome,
                        x.vendas.Emissao,
                        Filial = x.filiais.Nome,
                        Regiao = x.regioes.Nome,
                        Segmento = x.segmentos.Nome,
                        Representante = x.representantes.Nome,
                        Gerente = x.gerentes.Nome,
                        x.vendas.Devolucao
                    },
                    x => new { x.vendasProduto, x.produtos })
            .OrderBy(g => g.Key.Nota)
            .Select(
                    g => new
                    {
                        g,
                        SubTotal = valorTotal != 0 ? g.Sum(v => v.vendasProduto.Valor) : 0,
                        Rentabilidade = rentabilidadeTotal != 0 ? g.Sum(v => v.vendasProduto.Rentabilidade) : 0,
                        Quantidade = g.Sum(v => v.vendasProduto.Quantidade),
                        Litros = litrosTotal != 0 ? g.Sum(v => v.vendasProduto.Litros) : 0,
                        Quilos = quilosTotal != 0 ? g.Sum(v => v.vendasProduto.Quilos) : 0,
                        Metros = metrosTotal != 0 ? g.Sum(v => v.vendasProduto.Metros) : 0,
                        Valor1 = valor1Total != 0 ? g.Sum(v => v.vendasProduto.Valor1) : 0,
                        Valor2 = valor2Total != 0 ? g.Sum(v => v.vendasProduto.Valor2) : 0,
                        Valor3 = valor3Total != 0 ? g.Sum(v => v.vendasProduto.Valor3) : 0,
                        Valor4 = valor4Total != 0 ? g.Sum(v => v.vendasProduto.Valor4) : 0,
                        Valor5 = valor5Total != 0 ? g.Sum(v => v.vendasProduto.Valor5) : 0
                    }
                    )
            .Select(x => new RelatorioVendasNotaList
            {
                VendaID = x.g.Key.ID,
                Nota = x.g.Key.Nota,
                Canal = x.g.Key.Canal,
                Cliente = x.g.Key.Cliente,
                ClienteID = x.g.Key.ClienteID,
                Coringa = x.g.Key.Coringa,
                Campo1 = x.g.Key.Campo1,
                Campo2 = x.g.Key.Campo2,
                Campo3 = x.g.Key.Campo3,
                Campo4 = x.g.Key.Campo4,
                Campo5 = x.g.Key.Campo5,
                Emissao = x.g.Key.Emissao,
                Filial = x.g.Key.Filial,
                Regiao = x.g.Key.Regiao,
                Segmento = x.g.Key.Segmento,
                Representante = x.g.Key.Representante,
                Gerente = x.g.Key.Gerente,
                Valor = x.SubTotal,
                ValorPercentual = valorTotal == 0 ? 0 : (float)(x.SubTotal / valorTotal) * 100f,
                Rentabilidade = x.Rentabilidade,
                RentabilidadePercentual = rentabilidadeTotal == 0 ? 0 : (float)(x.Rentabilidade / rentabilidadeTotal) * 100f,
                Quantidade = x.Quantidade,
                QuantidadePercentual = quantidadeTotal == 0 ? 0 : (float)(x.Quantidade / quantidadeTotal) * 100f,
                Litros = x.Litros,
                LitrosPercentual = litrosTotal == 0 ? 0 : (float)(x.Litros / litrosTotal) * 100f,
                Quilos = x.Quilos,
                QuilosPercentual = quilosTotal == 0 ? 0 : (float)(x.Quilos / quilosTotal) * 100f,
                Metros = x.Metros,
                MetrosPercentual = metrosTotal == 0 ? 0 : (float)(x.Metros / metrosTotal) * 100f,
                Valor1 = x.Valor1,
                Valor1Percentual = valor1Total == 0 ? 0 : (float)(x.Valor1 / valor1Total) * 100f,
                Valor2 = x.Valor2,
                Valor2Percentual = valor2Total == 0 ? 0 : (float)(x.Valor2 / valor2Total) * 100f,
                Valor3 = x.Valor3,
                Valor3Percentual = valor3Total == 0 ? 0 : (float)(x.Valor3 / valor3Total) * 100f,
                Valor4 = x.Valor4,
                Valor4Percentual = valor4Total == 0 ? 0 : (float)(x.Valor4 / valor4Total) * 100f,
                Valor5 = x.Valor5,
                Valor5Percentual = valor5Total == 0 ? 0 : (float)(x.Valor5 / valor5Total) * 100f,
                Itens = x.g.Count(),
                // The invoice's margin and average price, which the view shows like its shares above.
                Margem = x.SubTotal == 0 ? 0 : (float)(x.Rentabilidade / x.SubTotal),
                PrecoMedioProduto = x.Quantidade == 0 ? 0 : x.SubTotal / (decimal)x.Quantidade,
                Devolucao = x.g.Key.Devolucao
            });
        }
    }
}
