/*
 * Estimates a churn-risk score and its reasons for each requested customer that has sales, and
 * maps scores to levels, brushes, icons and texts for a WPF screen. GetClientesChancePerda first
 * computes portfolio-wide baselines: the inactivity threshold in days, the average days between
 * purchases and the average distinct products per customer over the last year. It then groups each
 * customer's sales and sale lines and hands them to GetChancePerda. GetChancePerda combines up to
 * five factor scores into one percentage clamped to 0.01–0.99, or null for a customer already
 * inactive. GetNivel buckets a score, and the colour, icon and description methods take that
 * bucket.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using System.Windows.Media;

namespace ValraRen.Services
{
    public class ChanceDePerdaServices
    {
        /// <summary>
        /// Short recommendation text for a reason; any value outside the five declared members
        /// throws.
        /// </summary>
        public static string GetDescricaoRecomendacaoResumidaFromMotivo(ChancePerdaMotivo chancePerdaMotivo)
        {
            return chancePerdaMotivo switch
            {
                ChancePerdaMotivo.ClienteNovo => "Realize novas vendas",
                ChancePerdaMotivo.QuedaNoFaturamento => "Aumente o ticket médio ou a frequência de venda",
                ChancePerdaMotivo.BaixaVariedadeDeProdutos => "Ofereça um mix maior de produtos",
                ChancePerdaMotivo.MuitoTempoSemCompra => "Realize uma nova venda",
                ChancePerdaMotivo.FrequenciaBaixaDeCompras => "Aumente a frequencia de vendas",
                _ => throw new ArgumentOutOfRangeException(nameof(chancePerdaMotivo)),
            };
        }

        /// <summary>
        /// Longer wording of the same advice as GetDescricaoRecomendacaoResumidaFromMotivo, with
        /// the same members accepted and the same exception otherwise.
        /// </summary>
        public static string GetDescricaoRecomendacaoCompletaFromMotivo(ChancePerdaMotivo chancePerdaMotivo)
        {
            return chancePerdaMotivo switch
            {
                ChancePerdaMotivo.ClienteNovo => "Cliente muito novo, continue vendendo para fidelizá-lo",
                ChancePerdaMotivo.QuedaNoFaturamento => "O cliente vem diminuindo suas compras, tente aumentar o ticket médio ou a frequência de venda",
                ChancePerdaMotivo.BaixaVariedadeDeProdutos => "O cliente vem comprando poucos produtos, ofereça uma variedade maior nas próximas vendas",
                ChancePerdaMotivo.MuitoTempoSemCompra => "O cliente já não compra há algum tempo, tente uma nova venda",
                ChancePerdaMotivo.FrequenciaBaixaDeCompras => "O cliente demora entra uma compra e outra, experimente aumentar a frequencia de vendas",
                _ => throw new ArgumentOutOfRangeException(nameof(chancePerdaMotivo)),
            };
        }

        /// <summary>
        /// A reason is attached to a result only when its factor score reaches 0.9 in
        /// GetChancePerda.
        /// </summary>
        public enum ChancePerdaMotivo
        {
            ClienteNovo,
            MuitoTempoSemCompra,
            BaixaVariedadeDeProdutos,
            QuedaNoFaturamento,
            FrequenciaBaixaDeCompras
        }

        /// <summary>
        /// Percentual is null, with an empty Motivos, when the last purchase is older than the
        /// inactivity threshold; otherwise it lies between 0.01 and 0.99.
        /// </summary>
        public record ChancePerda(float? Percentual, ChancePerdaMotivo[] Motivos);

        /// <summary>
        /// Returns entries only for requested IDs that have at least one sale with at least one
        /// sale line, because both joins are inner joins. When DesconsiderarDevolucoes is set,
        /// returns are removed from both sales and sale lines before the baselines are computed, so
        /// the baselines and each customer's factors use the same data.
        /// </summary>
        public static Dictionary<int, ChancePerda> GetClientesChancePerda(int[] clientesIDs, Database database)
        {
            var vendas = Preferencias.GetPreferencias().DesconsiderarDevolucoes
                ? database.TodasVendas.Where(x => x.Devolucao == false).ToHashSet()
                : database.TodasVendas;
            var vendasProdutos = Preferencias.GetPreferencias().DesconsiderarDevolucoes
                ? database.TodasVendasProduto.Where(x => x.Devolucao == false).ToHashSet()
                : database.TodasVendasProduto;
            // The baselines below are computed once for the whole portfolio and passed into each
            // customer's GetChancePerda call.
            var periodoPermitido = database.PeriodoPermitido;
            var configuracoesAtividade = ConfiguracoesAtividade.GetFromPreferences();
            int comQuantosDiasClienteSeTornaInativo = Calcular_ComQuantosDiasClienteSeTornaInativo();
            double frequenciaComprasCarteira = FrequenciaCompraMediaClientesEmDias(vendas);
            double produtosPorClienteNoUltimoAno = Calcular_ProdutosPorClienteNoUltimoAno(vendas, vendasProdutos);
            var dataUmAnoAtras = periodoPermitido.Final.AddYears(-1);
            // Each sale repeats once per sale line after the second join, which is why the sales
            // in each group are passed through Distinct.
            return clientesIDs
                .Join(vendas, clienteID => clienteID, venda => venda.ClienteID, (clienteID, venda) => new { clienteID, venda })
                .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
                .GroupBy(x => x.a.clienteID, y => new { venda = y.a.venda, vendaProduto = y.vendaProduto })
                .Select(g => new
                {
                    ClienteID = g.Key,
                    ChancePerda = GetChancePerda(
                        g.Key,
                        periodoPermitido,
                        configuracoesAtividade,
                        comQuantosDiasClienteSeTornaInativo,
                        frequenciaComprasCarteira,
                        produtosPorClienteNoUltimoAno,
                        g.Select(x => x.venda).Distinct().ToList(),
                        g.Select(x => x.vendaProduto).ToList(),
                        dataUmAnoAtras
                        )
                })
                .ToDictionary(x => x.ClienteID, x => x.ChancePerda);


            // For each customer, takes the days between the first and last sale and divides them
            // by the number of sales minus one. Sales on days 0, 30 and 60 give 60/2 = 30.
            // Customers whose sales all fall on one day are skipped, which also avoids a zero
            // divisor. Returns the mean over the remaining customers, or 0 when none remain.
            double FrequenciaCompraMediaClientesEmDias(HashSet<Venda> vendas)
            {
                var clientesFrequencias = vendas
                    .GroupBy(venda => new { venda.ClienteID })
                    .Select(g => new { g, minimo = g.Min(v => v.Emissao) })
                    .Select(a => new { a, maximo = a.g.Max(v => v.Emissao) })
                    .Select(a => new { a, dias = a.maximo.Subtract(a.a.minimo).Days })
                    .Where(a => a.dias > 0)
                    .Select(a => Convert.ToDouble(a.dias) / (a.a.a.g.Count() - 1));
                if (clientesFrequencias.Any())
                    return clientesFrequencias.Average();
                return 0;
            }


            // Counts the days, as DiasAte measures them, from MesesParaSeTornarInativo months
            // before the period end up to the end. A customer whose last sale is older than this
            // is treated as inactive.
            int Calcular_ComQuantosDiasClienteSeTornaInativo()
            {
                return periodoPermitido.Final.AddMonths(configuracoesAtividade.MesesParaSeTornarInativo * -1).DiasAte(periodoPermitido.Final);
            }

            // Averages the distinct products bought per customer, counting only customers with a
            // sale dated on or after one year before the period end. With no such customer, the
            // division is 0/0 and yields NaN.
            double Calcular_ProdutosPorClienteNoUltimoAno(HashSet<Venda> vendas, HashSet<VendaProduto> vendasProdutos)
            {
                DateOnly dataInicial = periodoPermitido.Final.AddYears(-1);

                var clientes = vendas
                    .Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda = venda, vendaProduto = vendaProduto })
                    .Where(a => a.venda.Emissao >= dataInicial)
                    .Select(a => new { ClienteID = a.venda.ClienteID, ProdutoID = a.vendaProduto.ProdutoID })
                    .GroupBy(a => a.ClienteID, a => a.ProdutoID, (key, g) => new { ClienteID = key, Produtos = g.Distinct().Count() })
                    .ToList();

                return (double)clientes.Sum(x => x.Produtos) / clientes.Count;
            }
        }

        /// <summary>
        /// Receives one customer's sales and sale lines together with the portfolio baselines from
        /// GetClientesChancePerda. The inner result is clamped to 0.01–0.99. A null Percentual
        /// makes both lifted comparisons false, so it passes through as null.
        /// </summary>
        public static ChancePerda GetChancePerda(int clienteID, Periodo periodoPermitido, ConfiguracoesAtividade configuracoesAtividade, int comQuantosDiasClienteSeTornaInativo, double frequenciaComprasCarteira, double produtosPorClienteNoUltimoAno, List<Venda> vendas, List<VendaProduto> vendasProdutos, DateOnly dataUmAnoAtras)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(clienteID, configuracoesAtividade);
            var chance = GetChancePerdaInternal();
            return new ChancePerda(chance.Percentual > 0.99f ? 0.99f : chance.Percentual < 0.01f ? 0.01f : chance.Percentual, chance.Motivos);

            // Factors that lack enough history return null and are left out of the average.
            // Novelty and product variety are always included.
            ChancePerda GetChancePerdaInternal()
            {
                var medias = new List<float>();
                var motivos = new List<ChancePerdaMotivo>();
                //Novidade
                float chanceNovidadeDentroRegras = Calcular_ChanceNovidadeDentroRegras();
                medias.Add(chanceNovidadeDentroRegras);
                if (chanceNovidadeDentroRegras >= 0.9f)
                    motivos.Add(ChancePerdaMotivo.ClienteNovo);

                //Queda no faturamento
                float? chanceQuedaNaRentabilidadeDentroRegras = Calcular_ChanceQuedaNaRentabilidadeDentroRegras();
                if (chanceQuedaNaRentabilidadeDentroRegras != null)
                {
                    medias.Add((float)chanceQuedaNaRentabilidadeDentroRegras);
                    if (chanceQuedaNaRentabilidadeDentroRegras >= 0.9f)
                        motivos.Add(ChancePerdaMotivo.QuedaNoFaturamento);
                }

                //FrequenciaBaixadeCompras
                float? chanceDeFrequenciaBaixa = Calcular_ChancePorFrequenciaBaixaDeCompras();
                if (chanceDeFrequenciaBaixa != null)
                {
                    medias.Add((float)chanceDeFrequenciaBaixa);
                    if (chanceDeFrequenciaBaixa >= 0.9f)
                        motivos.Add(ChancePerdaMotivo.FrequenciaBaixaDeCompras);
                }

                //Baixa variedade de produtos
                float chanceProdutos = Calcular_ChancePorBaixaVariedadeDeProdutos();
                medias.Add(chanceProdutos);
                if (chanceProdutos >= 0.9f)
                    motivos.Add(ChancePerdaMotivo.BaixaVariedadeDeProdutos);

                //Muito tempo sem compra
                float? chanceTempoSemCompra = Calcular_ChanceTempoSemCompra();
                // A customer past the inactivity threshold gets no score at all and no reasons.
                if (chanceTempoSemCompra == null)
                    return new ChancePerda(null, Array.Empty<ChancePerdaMotivo>());
                // Appending the time-since-last-purchase score once per existing entry gives it
                // half the total weight. For example, [0.2, 0.5] plus a time score of 0.3 becomes
                // [0.2, 0.5, 0.3, 0.3], which averages 0.325.
                int quantidadeMedias = medias.Count;
                for (int i = 0; i < quantidadeMedias; i++)
                    medias.Add((float)chanceTempoSemCompra);
                if (chanceTempoSemCompra >= 0.9f)
                    motivos.Add(ChancePerdaMotivo.MuitoTempoSemCompra);

                // Scores above 0.9 are boosted by 20% before averaging, so 0.95 counts as 1.14.
                // The result is never below the time-since-last-purchase score.
                float media = medias.Select(x => x > 0.9f ? x * 1.2f : x).Average();
                return new ChancePerda(media < chanceTempoSemCompra ? chanceTempoSemCompra : media, motivos.ToArray());
            }

            // A customer who is new to the portfolio scores high. With a 90-day threshold and a
            // first sale 45 days before the period end, 1 − 45/180 = 0.75. The result is clamped
            // to 0–1, so it reaches 0 once the first sale is two thresholds old.
            float Calcular_ChanceNovidadeDentroRegras()
            {
                //primeira venda do cliente na carteira
                int dias = vendas.Min(x => x.Emissao).DiasAte(periodoPermitido.Final);

                float chance = 1 - Convert.ToSingle(dias) / (comQuantosDiasClienteSeTornaInativo * 2);
                if (chance > 1)
                    return 1;
                if (chance < 0)
                    return 0;
                return chance;
            }

            // Linear in the days since the last sale: 60 days against a 90-day threshold gives
            // 0.667. Past the threshold it returns null, which makes GetChancePerdaInternal drop
            // the score.
            float? Calcular_ChanceTempoSemCompra()
            {
                int dias = vendas.Max(x => x.Emissao).DiasAte(periodoPermitido.Final);
                if (dias > comQuantosDiasClienteSeTornaInativo)
                    return null;
                return Convert.ToSingle(dias) / comQuantosDiasClienteSeTornaInativo;
            }

            // Needs at least five distinct sale dates. A customer who buys more often than the
            // portfolio average scores 0. Otherwise the customer's interval from CalculadoraKPI is
            // divided by three times the portfolio average, so 90 days against 30 gives 1. Values
            // above 1 are left to the final clamp.
            float? Calcular_ChancePorFrequenciaBaixaDeCompras()
            {
                var datas = vendas.Select(x => x.Emissao).Distinct();
                if (datas.Count() < 5)
                    return null;

                double frequenciaCompraCarteira = CalculadoraKPI.FrequenciaCompraEmDias(vendas);

                if (frequenciaCompraCarteira < frequenciaComprasCarteira)
                    return 0;

                return Convert.ToSingle(frequenciaCompraCarteira / (frequenciaComprasCarteira * 3));
            }

            // Compares the customer's distinct products over the last year with the portfolio
            // average. Three products against an average of 10 gives 1 − 0.3 = 0.7. Buying at
            // least the average floors the score at 0.
            float Calcular_ChancePorBaixaVariedadeDeProdutos()
            {
                int produtosPertencentes = vendas
                    .Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda = venda, vendaProduto = vendaProduto })
                    .Where(a => a.venda.Emissao >= dataUmAnoAtras)
                    .Select(a => a.vendaProduto.ProdutoID)
                    .Distinct()
                    .Count();

                double chance = 1 - Convert.ToSingle(produtosPertencentes) / produtosPorClienteNoUltimoAno;
                return (float)(chance < 0 ? 0 : chance);
            }

            // Compares revenue in the latest threshold-sized window (chunk1) with the window just
            // before it (chunk2). It needs at least three distinct sale dates and a first sale at
            // least two windows old.
            float? Calcular_ChanceQuedaNaRentabilidadeDentroRegras()
            {
                var datas = vendas.Select(x => x.Emissao).Distinct();
                if (datas.Count() < 3)
                    return null;

                //Se a venda mais antiga estiver a menos de dois períodos de inatividade da data final do período, ignora
                if (datas.Min().DiasAte(periodoPermitido.Final) < comQuantosDiasClienteSeTornaInativo * 2)
                    return null;


                int tamanhoChunk = comQuantosDiasClienteSeTornaInativo;
                var vendasProdutosComData = Calcular_VendaProdutoComData();

                decimal chunk1Faturamento = vendasProdutosComData.Where(x => x.Item1 >= periodoPermitido.Final.AddDays(-tamanhoChunk)).Sum(x => x.Item2);
                decimal chunk2Faturamento = vendasProdutosComData.Where(x => x.Item1 >= periodoPermitido.Final.AddDays(-tamanhoChunk * 2) && x.Item1 < periodoPermitido.Final.AddDays(-tamanhoChunk)).Sum(x => x.Item2);

                //Verifica se houve crescimento na rentabilidade no segundo chunk.  Se houver, não entra na lista de ameaçados
                if (chunk1Faturamento > chunk2Faturamento)
                    return 0;

                //Verifica se não houve movimento de rentabilidade entre o segundo o e primeiro chunk (o cliente pode ficar fora da carteira por um tempo e depois retornar).
                if (chunk2Faturamento == decimal.Zero)
                {
                    // With no revenue in either window, the customer gets 0.99.
                    return chunk1Faturamento == decimal.Zero ? 0.99f : 0;
                }

                // The score is the fraction of revenue lost: 300 against 1000 gives 0.7.
                float chance = 1f - Convert.ToSingle(chunk1Faturamento / chunk2Faturamento);
                return chance < 0 ? 0 : chance;
            }

            // Sums sale-line values per issue date. The query is deferred, so each Where in the
            // revenue comparison re-runs the join.
            IEnumerable<(DateOnly, decimal)> Calcular_VendaProdutoComData()
            {
                var vendasProdutosComData = vendas
                    .Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda = venda, vendaProduto = vendaProduto })
                    .GroupBy(a => a.venda.Emissao, a => a.vendaProduto, (key, g) => new { emissao = key, vendasProdutos = g })
                    .Select(g => (g.emissao, g.vendasProdutos.Sum(x => x.Valor)));
                return vendasProdutosComData;
            }
        }

        /// <summary>
        /// Runs the batch path for a single ID. First throws when the customer has no sale with
        /// sale lines, because the dictionary is then empty. The thresholds come from preferences
        /// inside GetClientesChancePerda.
        /// </summary>
        public static ChancePerda GetChancePerda(int clienteID, ConfiguracoesAtividade configuracoesAtividade, Database database)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(clienteID, database, configuracoesAtividade);
            return GetClientesChancePerda(new[] { clienteID }, database).First().Value;
        }

        public static Brush GetCorPrincipal(ChancePerdaNivel nivel) => nivel switch
        {
            ChancePerdaNivel.Baixo => new SolidColorBrush(Color.FromRgb(0x03, 0xA8, 0x00)),
            ChancePerdaNivel.Medio => new SolidColorBrush(Color.FromRgb(0x33, 0xC4, 0xB5)),
            ChancePerdaNivel.Alto => new SolidColorBrush(Color.FromRgb(0xFF, 0x7A, 0x00)),
            ChancePerdaNivel.MuitoAlto => new SolidColorBrush(Color.FromRgb(0xFF, 0x00, 0x00)),
            _ => throw new ArgumentOutOfRangeException(nameof(nivel)),
        };

        /// <summary>
        /// Uses the same RGB values as GetCorPrincipal with a fixed partial alpha, which makes it
        /// the translucent background for each level.
        /// </summary>
        public static Brush GetCorFundo(ChancePerdaNivel nivel) => nivel switch
        {
            ChancePerdaNivel.Baixo => new SolidColorBrush(Color.FromArgb(0x28, 0x03, 0xA8, 0x00)),
            ChancePerdaNivel.Medio => new SolidColorBrush(Color.FromArgb(0x28, 0x33, 0xC4, 0xB5)),
            ChancePerdaNivel.Alto => new SolidColorBrush(Color.FromArgb(0x28, 0xFF, 0x7A, 0x00)),
            ChancePerdaNivel.MuitoAlto => new SolidColorBrush(Color.FromArgb(0x28, 0xFF, 0x00, 0x00)),
            _ => throw new ArgumentOutOfRangeException(nameof(nivel)),
        };

        /// <summary>
        /// The key is resolved through the current application's resources, so each of these keys
        /// must be defined there.
        /// </summary>
        public static ImageSource GetIcone(ChancePerdaNivel nivel)
        {
            string key = nivel switch
            {
                ChancePerdaNivel.Baixo => "IconeChancePerdaBaixa",
                ChancePerdaNivel.Medio => "IconeChancePerdaMedia",
                ChancePerdaNivel.Alto => "IconeChancePerdaAlta",
                ChancePerdaNivel.MuitoAlto => "IconeChancePerdaMuitoAlta",
                _ => throw new ArgumentOutOfRangeException(nameof(nivel)),
            };
            return (ImageSource)System.Windows.Application.Current.FindResource(key);
        }

        public static string GetDescricao(ChancePerdaNivel nivel) => nivel switch
        {
            ChancePerdaNivel.Baixo => "Baixo",
            ChancePerdaNivel.Medio => "Médio",
            ChancePerdaNivel.Alto => "Alto",
            ChancePerdaNivel.MuitoAlto => "Muito alto",
            _ => throw new ArgumentOutOfRangeException(nameof(nivel)),
        };

        /// <summary>
        /// Lower bounds are exclusive in order: 0.05 is Baixo, 0.5 is Medio, 0.85 is Alto, and 0.9
        /// or more is MuitoAlto. NaN fails every comparison and falls to MuitoAlto.
        /// </summary>
        public static ChancePerdaNivel GetNivel(float riscoDePerda) => riscoDePerda switch
        {
            < 0.1f => ChancePerdaNivel.Baixo,
            < 0.7f => ChancePerdaNivel.Medio,
            < 0.9f => ChancePerdaNivel.Alto,
            _ => ChancePerdaNivel.MuitoAlto
        };

        /// <summary>
        /// Ordered from lowest to highest risk, matching the thresholds in GetNivel.
        /// </summary>
        public enum ChancePerdaNivel
        {
            Baixo,
            Medio,
            Alto,
            MuitoAlto
        }
    }
}
