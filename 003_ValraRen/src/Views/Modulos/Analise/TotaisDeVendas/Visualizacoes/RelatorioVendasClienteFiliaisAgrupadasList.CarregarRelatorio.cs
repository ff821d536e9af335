/*
 * Builds spreadsheet rows on a background thread, one row per group that
 * VendaRelatorio.AgruparPorCliente returns, with the group key shown in the Agrupador column. Each
 * row sums product-level quantities and values and counts distinct sales. Running totals build up
 * in local variables inside the Select lambda, and progress goes out through progresso. Unless
 * TabelaBloqueada is set, a totals row follows the client rows, and rows for ClientesInativos come
 * last when that collection is not null.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.VirtualDatabase;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;

/// <summary>
/// Visualização AgrupaVendaPorCliente (agrupa todas as vendas do cliente em filiais)
/// </summary>
public partial class RelatorioVendasClienteFiliaisAgrupadasList
{
    public async Task CarregarRelatorio()
    {
        // The await resumes here only after the whole list, including any totals and inactive
        // rows, has been built on the thread pool.
        PlanilhaData = await Task.Run(() =>
        {
            // Agrupa por chave personalizada (configurada por ConfigurarChaveAgrupamento)
            var agrupados = from cliente in VendaRelatorio.AgruparPorCliente()
                            let vendasCliente = cliente.Select(x => x.vendas).Distinct().ToList()
                            let vendasPordutoCliente = cliente.Select(x => x.vendasproduto).ToList()
                            let dataPrimeiraCompra = vendasCliente.Min(v => v.Data)
                            let dataUltimaCompra = vendasCliente.Max(v => v.Data)
                            let dias = dataPrimeiraCompra.DiasAte(dataFinalFiltro)
                            select new
                            {
                                // vendasCliente drops repeated sale entries with Distinct, so a
                                // sale that appears once per product line counts as one order in
                                // Pedidos. dias runs from the first purchase up to
                                // dataFinalFiltro, not from the last purchase.
                                cliente,
                                vendasCliente,
                                vendasPordutoCliente,
                                dataPrimeiraCompra,
                                dataUltimaCompra,
                                dias
                            };

            // The query is deferred, so Count runs the grouping and the let clauses once here, and
            // the Select below runs them again.
            var totalClientes = agrupados.Count();
            // These totals are captured by the Select lambda. They hold final values only after
            // ToList has enumerated every group once.
            double quilosTotal = 0, litrosTotal = 0, metrosTotal = 0;
            decimal valor1Total = 0, valor2Total = 0, valor3Total = 0, valor4Total = 0, valor5Total = 0;
            int pedidosTotal = 0;
            decimal valorTotal = 0, rentabilidadeTotal = 0;
            int quantidadeTotal = 0;
            var clientesProcessados = 0.0;
            // A result of zero or less turns off the per-client progress reports in the check
            // further down.
            int incrementarACadaQuantosClientes = CalcularFrequenciaNotificacao(totalClientes);

            var resultado = agrupados.Select(c =>
            {
                // Client fields such as code, city, email and phone take the first element of the
                // group. NomeRepresentante instead joins every distinct name in sorted order.
                // Media divides value by distinct orders, so 1200 over 3 orders gives 400.
                // Carteira sums the sale-level Valor, while Valor sums the product lines.
                var preenchido = new PlanilhaLinha()
                {
                    PlanilhaColunas = new PlanilhaColunas(ColunasVisiveis),
                    ReferenciaOriginal = c,

                    Cliente = c.cliente.Select(x => x.cliente.ID).First(),
                    CodigoCidade = c.cliente.Select(x => x.cliente.CidadeID).First(),
                    UF = c.cliente.Select(x => x.cidade.EstadoID).First(),
                    NomeRepresentante = string.Join(", ", c.cliente.Select(x => x.representantes.Nome).Distinct().OrderBy(r => r)),
                    Agrupador = c.cliente.Key, // Como são vendas agrupadas, a coluna 'Agrupador' se torna o Nome da Agremiação
                    Rede = c.cliente.Select(x => x.cliente.Rede).First(),
                    Email = c.cliente.Select(x => x.cliente.Email).First(),
                    Campo1 = c.cliente.Select(x => x.campo1.Nome).First(),
                    Campo2 = c.cliente.Select(x => x.campo2.Nome).First(),
                    Campo3 = c.cliente.Select(x => x.campo3.Nome).First(),
                    Campo4 = c.cliente.Select(x => x.campo4.Nome).First(),
                    Campo5 = c.cliente.Select(x => x.campo5.Nome).First(),
                    Telefone = c.cliente.Select(x => x.cliente.Telefone).First(),
                    Quilos = c.vendasPordutoCliente.Sum(v => v.Quilos),
                    Litros = c.vendasPordutoCliente.Sum(v => v.Litros),
                    Metros = c.vendasPordutoCliente.Sum(v => v.Metros),
                    Produto = c.cliente.DistinctBy(x => x.vendasproduto.ProdutoID).Count(),
                    Valor1 = c.vendasPordutoCliente.Sum(v => v.Valor1),
                    Valor2 = c.vendasPordutoCliente.Sum(v => v.Valor2),
                    Valor3 = c.vendasPordutoCliente.Sum(v => v.Valor3),
                    Valor4 = c.vendasPordutoCliente.Sum(v => v.Valor4),
                    Valor5 = c.vendasPordutoCliente.Sum(v => v.Valor5),
                    Pedidos = c.vendasCliente.Count,
                    Dias = c.dias,
                    Valor = c.vendasPordutoCliente.Sum(v => v.Valor),
                    Rentabilidade = c.vendasPordutoCliente.Sum(v => v.Rentabilidade),
                    Media = c.vendasPordutoCliente.Sum(v => v.Valor) / c.vendasCliente.Count,
                    Quantidade = c.vendasPordutoCliente.Sum(v => v.Quantidade),
                    Carteira = c.vendasCliente.Sum(v => v.Valor),
                };

                // Totalizadores
                quilosTotal += c.vendasPordutoCliente.Sum(v => v.Quilos);
                // Each total adds the same sum written to the row, so the totals row matches the
                // column sums of the client rows.
                litrosTotal += c.vendasPordutoCliente.Sum(v => v.Litros);
                metrosTotal += c.vendasPordutoCliente.Sum(v => v.Metros);
                valor1Total += c.vendasPordutoCliente.Sum(v => v.Valor1);
                valor2Total += c.vendasPordutoCliente.Sum(v => v.Valor2);
                valor3Total += c.vendasPordutoCliente.Sum(v => v.Valor3);
                valor4Total += c.vendasPordutoCliente.Sum(v => v.Valor4);
                valor5Total += c.vendasPordutoCliente.Sum(v => v.Valor5);
                pedidosTotal += c.vendasCliente.Count;
                valorTotal += c.vendasPordutoCliente.Sum(v => v.Valor);
                rentabilidadeTotal += c.vendasPordutoCliente.Sum(v => v.Rentabilidade);
                quantidadeTotal += c.vendasPordutoCliente.Sum(v => v.Quantidade);
                clientesProcessados++;

                // Reports every N clients and at the last one. With N = 50 and 120 clients,
                // reports go out at 50, 100 and 120.
                if (!TabelaBloqueada && incrementarACadaQuantosClientes > 0 && ((int)clientesProcessados % incrementarACadaQuantosClientes == 0 || clientesProcessados == totalClientes))
                    progresso.Report(clientesProcessados);

                return preenchido;
            }).ToList();

            if (!TabelaBloqueada)
            {
                // This final report marks completion even when the frequency was zero and no
                // per-client report was sent.
                progresso.Report(totalClientes);

                // Adiciona a linha de TOTALIZADORES
                resultado.Add(new PlanilhaLinha()
                {
                    PlanilhaColunas = new(ColunasVisiveis),
                    Quilos = quilosTotal,
                    Litros = litrosTotal,
                    Metros = metrosTotal,
                    Valor1 = valor1Total,
                    Valor2 = valor2Total,
                    Valor3 = valor3Total,
                    Valor4 = valor4Total,
                    Valor5 = valor5Total,
                    Pedidos = pedidosTotal,
                    Valor = valorTotal,
                    Rentabilidade = rentabilidadeTotal,
                    Quantidade = quantidadeTotal
                });
            }

            // Inactive clients get only identity and registration columns. Their numeric columns
            // keep the PlanilhaLinha defaults, and because they are added after the totals row,
            // they are not part of it.
            if (ClientesInativos is not null)
            {
                // Cria as linhas dos clientes que estão na base histórica e não teve compra no periodo dos filtros
                var linhas = ClientesInativos.Select(cli => new PlanilhaLinha()
                {
                    PlanilhaColunas = new(ColunasVisiveis),
                    ClienteNovo = "Cliente Inativo",
                    Cliente = cli.ID,
                    CodigoCidade = cli.CidadeID,
                    UF = cli.cidade.EstadoID,
                    NomeRepresentante = cli.representante.Nome,
                    Agrupador = cli.Nome, // Como são vendas agrupadas, a coluna 'Agrupador' se torna o Nome da Agremiação
                    Rede = cli.Rede,
                    Email = cli.Email,
                    Campo1 = cli.campo1.Nome,
                    Campo2 = cli.campo2.Nome,
                    Campo3 = cli.campo3.Nome,
                    Campo4 = cli.campo4.Nome,
                    Campo5 = cli.campo5.Nome,
                    Telefone = cli.Telefone,
                });

                resultado.AddRange(linhas);
            }
            return resultado;
        });
        // When the table is blocked, none of the reports inside the task ran, so a single report
        // is sent after the build.
        if (TabelaBloqueada) progresso.Report(1);

        // Set after the await because it writes onto the newly assigned PlanilhaData.
        PlanilhaData.CaminhosSalvos = carregarCaminhos;
    }
}
