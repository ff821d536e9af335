/*
 * Builds a per-client sales report from the in-memory Database. Lista first sums database-wide
 * totals. It then inner-joins clients with their city, state, sales, sale items, representatives
 * and the five custom-field tables, groups the rows by client, and folds each group into one
 * RelatorioVendasClienteList row. CalculaValorUltimaVenda supplies the value of the last sale day.
 * The totals are read when Lista is called, but the row query is deferred LINQ, so the joins and
 * per-client sums run only when the caller enumerates the result.
 */
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    /// <summary>
    /// One report row per client. Most numeric fields pair an absolute figure for the client with
    /// that figure's share of the same measure over the whole database, and the string fields carry
    /// the client's registration data taken from the grouping key in Lista.
    /// </summary>
    public class RelatorioVendasClienteList
    {
        public string Nome { get; set; }
        public int ClienteID { get; set; }
        public decimal Valor { get; set; }
        /// <summary>
        /// Percentage fields are on a 0 to 100 scale: Lista divides the client's figure by the
        /// database total and multiplies by 100, so 250 out of 1000 becomes 25.
        /// </summary>
        public float ValorPercentual { get; set; }
        public decimal Rentabilidade { get; set; }
        public float RentabilidadePercentual { get; set; }
        public double Quantidade { get; set; }
        public float QuantidadePercentual { get; set; }
        public double Litros { get; set; }
        public float LitrosPercentual { get; set; }
        public double Quilos { get; set; }
        public float QuilosPercentual { get; set; }
        public double Metros { get; set; }
        public float MetrosPercentual { get; set; }
        public decimal Valor1 { get; set; }
        public float Valor1Percentual { get; set; }
        public decimal Valor2 { get; set; }
        public float Valor2Percentual { get; set; }
        public decimal Valor3 { get; set; }
        public float Valor3Percentual { get; set; }
        public decimal Valor4 { get; set; }
        public float Valor4Percentual { get; set; }
        public decimal Valor5 { get; set; }
        public float Valor5Percentual { get; set; }
        public int Pedidos { get; set; }
        public float PedidosPercentual { get; set; }
        public int Produtos { get; set; }
        /// <summary>
        /// Rentabilidade as a percentage of Valor for this client, set to 0 when Valor is 0; 250
        /// over 1000 gives 25.
        /// </summary>
        public float Margem { get; set; }
        /// <summary>
        /// Valor divided by the number of distinct sales of the client, so 900 over 3 sales gives
        /// 300.
        /// </summary>
        public decimal TicketMedio { get; set; }
        /// <summary>
        /// Days since the first purchase divided by the distinct sales count using integer
        /// division, so 100 days over 3 sales gives 33.
        /// </summary>
        public int DiasEntrePedidos { get; set; }
        public decimal ValorMedioPorMes { get; set; }
        /// <summary>
        /// Day count returned by DiasAte from the first sale's emission date to the database's
        /// DataFinalSelecionada.
        /// </summary>
        public int TempoDeVida { get; set; }
        public DateOnly DataUltimaVenda { get; set; }
        /// <summary>
        /// Sum of item values over every sale of this client issued on DataUltimaVenda, so two
        /// sales on that day with items worth 100 and 50 give 150.
        /// </summary>
        public decimal ValorUltimaVenda { get; set; }
        /// <summary>
        /// Distinct representative names across all of the client's sales, sorted and joined with a
        /// comma and a space.
        /// </summary>
        public string Representantes { get; set; }
        public string UltimoRepresentante { get; set; }
        public string CNPJ { get; set; }
        public string Endereco { get; set; }
        public string Bairro { get; set; }
        public string Cidade { get; set; }
        public string Estado { get; set; }
        public string CEP { get; set; }
        public string Telefone { get; set; }
        public string Email { get; set; }
        public string Campo1 { get; set; }
        public string Campo2 { get; set; }
        public string Campo3 { get; set; }
        public string Campo4 { get; set; }
        public string Campo5 { get; set; }
        public string Observacoes { get; set; }

        /// <summary>
        /// Joins the client's sales to their items by sale ID, keeps only the items whose sale was
        /// issued on dataFinal, and sums their Valor. The result is 0 when no sale falls on that
        /// date. Lista passes the client's last emission date, so at least one sale always matches
        /// there.
        /// </summary>
        private static decimal CalculaValorUltimaVenda(List<Venda> vendas, List<VendaProduto> vendasProduto, DateOnly dataFinal)
        {
            return vendas.Join(
                vendasProduto,
                v => v.ID,
                vp => vp.VendaID,
                (v, vp) => new { v, vp })
            .Where(a => a.v.Emissao == dataFinal)
            .Select(a => a.vp.Valor)
            .Sum(c => c);
        }
        /// <summary>
        /// Returns one row per client that has at least one sale item whose city, state,
        /// representative and all five custom fields resolve. Because every join is an inner join,
        /// clients without sales, or with any unmatched link, are left out of the report. Rows come
        /// out ordered by client name.
        /// </summary>
        public static IEnumerable<RelatorioVendasClienteList> Lista(
           Database virtualDatabase,
           IProgress<double> progresso)
        {
            var totalClientes = virtualDatabase.Clientes.Count();
            var incrementarACadaQuantosClientes = totalClientes / 100;
            if (incrementarACadaQuantosClientes == 0) //previne divisão por 0
                incrementarACadaQuantosClientes = 1;
            var clientesProcessados = 0.0;

            // These totals cover every entry in VendasProduto and Vendas, including those of
            // clients dropped by the inner joins below, so the client percentages need not add up
            // to 100.
            var valorTotal = virtualDatabase.VendasProduto.Sum(v => v.Valor);
            var rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
            var quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
            var pedidosTotal = virtualDatabase.Vendas.Count();
            // Each optional measure is summed only when the database reports having it; otherwise
            // its total stays 0.
            var litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0.0;
            var quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0.0;
            var metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0.0;
            // The row builder checks these five totals for zero before dividing, giving a 0
            // percentage instead.
            var valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : 0;
            var valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : 0;
            var valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : 0;
            var valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : 0;
            var valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : 0;

            // Read once here so every row measures lifetime and average intervals against the same
            // final date.
            var dataFinalFiltro = virtualDatabase.DataFinalSelecionada;



            // After the joins, each element is one sale item carrying its sale, client, city,
            // state, representative and custom-field rows. The grouping key holds all the client
            // fields shown in the report, so the formatted CNPJ and the Bairro defaulted to an
            // empty string are fixed per group. A sale with several items appears once per item,
            // which is why the sales list is made distinct. Each later Select wraps the previous
            // anonymous object in a field named a and adds one value.
            return virtualDatabase.Clientes
                .Join(virtualDatabase.Cidades,
                    cliente => cliente.CidadeID,
                    cidade => cidade.ID,
                    (cliente, cidade) => new { cliente, cidade })
                .Join(virtualDatabase.Estados,
                    a => a.cidade.EstadoID,
                    estado => estado.ID,
                    (a, estado) => new { a, estado })
                .Join(virtualDatabase.Vendas,
                    a => a.a.cliente.ID,
                    vendas => vendas.ClienteID,
                    (a, vendas) => new { a, vendas })
                .Join(virtualDatabase.VendasProduto,
                    a => a.vendas.ID,
                    vendasproduto => vendasproduto.VendaID,
                    (a, vendasproduto) => new { a, vendasproduto })
                .Join(virtualDatabase.Representantes,
                    a => a.a.vendas.RepresentanteID,
                    representantes => representantes.ID,
                    (a, representantes) => new { a, representantes })
                .Join(virtualDatabase.ClientesCampos1,
                    a => a.a.a.a.a.cliente.Campo1ID,
                    campo1 => campo1.ID,
                    (a, campo1) => new { a, campo1 })
                .Join(virtualDatabase.ClientesCampos2,
                    a => a.a.a.a.a.a.cliente.Campo2ID,
                    campo2 => campo2.ID,
                    (a, campo2) => new { a, campo2 })
                .Join(virtualDatabase.ClientesCampos3,
                    a => a.a.a.a.a.a.a.cliente.Campo3ID,
                    campo3 => campo3.ID,
                    (a, campo3) => new { a, campo3 })
                .Join(virtualDatabase.ClientesCampos4,
                    a => a.a.a.a.a.a.a.a.cliente.Campo4ID,
                    campo4 => campo4.ID,
                    (a, campo4) => new { a, campo4 })
                .Join(virtualDatabase.ClientesCampos5,
                    a => a.a.a.a.a.a.a.a.a.cliente.Campo5ID,
                    campo5 => campo5.ID,
                    (a, campo5) => new { a, campo5 })
                //agrupa por cliente, mantendo as vendas, os produtos vendidos e os representantes
                .GroupBy(a => new
                {
                    ClienteID = a.a.a.a.a.a.a.a.a.a.cliente.ID,
                    ClienteNome = a.a.a.a.a.a.a.a.a.a.cliente.Nome,
                    Cidade = a.a.a.a.a.a.a.a.a.a.cidade.Nome,
                    Estado = a.a.a.a.a.a.a.a.a.estado.Nome,
                    a.a.a.a.a.a.a.a.a.a.cliente.CEP,
                    CNPJ = Cliente.GetCnpjFormatado(a.a.a.a.a.a.a.a.a.a.cliente.CnpjTotal),
                    a.a.a.a.a.a.a.a.a.a.cliente.Email,
                    a.a.a.a.a.a.a.a.a.a.cliente.Endereco,
                    Bairro = a.a.a.a.a.a.a.a.a.a.cliente.BairroLocalizado ?? "",
                    a.a.a.a.a.a.a.a.a.a.cliente.Observacoes,
                    a.a.a.a.a.a.a.a.a.a.cliente.Telefone,
                    Campo1 = a.a.a.a.a.campo1.Nome,
                    Campo2 = a.a.a.a.campo2.Nome,
                    Campo3 = a.a.a.campo3.Nome,
                    Campo4 = a.a.campo4.Nome,
                    Campo5 = a.campo5.Nome,
                },
                a => new
                {
                    vendas = a.a.a.a.a.a.a.a.vendas,
                    vendasproduto = a.a.a.a.a.a.a.vendasproduto,
                    representantes = a.a.a.a.a.a.representantes,
                })
                //converte as vendas distintas em uma lista
                .Select(g => new
                {
                    g,
                    vendas = g.Select(v => v.vendas).Distinct().ToList(),
                })
                //converte as vendas do produto em uma lista
                .Select(a => new
                {
                    a,
                    vendasProduto = a.g.Select(v => v.vendasproduto).ToList(),
                })
                //pega o menor dia entre todas as vendas
                .Select(a => new
                {
                    a,
                    dataPrimeiraCompra = a.a.vendas.Min(v => v.Emissao),
                })
                //pega o último dia entre todas as vendas
                .Select(a => new
                {
                    a,
                    dataUltimaCompra = a.a.a.vendas.Max(v => v.Emissao),
                })
                //dias desde a primeira compra
                .Select(a => new
                {
                    a,
                    diasDesdePrimeiraCompra = a.a.dataPrimeiraCompra.DiasAte(dataFinalFiltro),
                })
                //valor de vendas do cliente
                .Select(a => new
                {
                    a,
                    valor = a.a.a.a.vendasProduto.Sum(v => v.Valor),
                })
                //rentabilidade de vendas do cliente
                .Select(a => new
                {
                    a,
                    rentabilidade = a.a.a.a.a.vendasProduto.Sum(v => v.Rentabilidade),
                })
                //quantidade vendida ao cliente
                .Select(a => new
                {
                    a,
                    quantidade = Convert.ToDouble(a.a.a.a.a.a.vendasProduto.Sum(v => v.Quantidade)),
                })
                //quilos de vendas nesse cliente
                .Select(a => new
                {
                    a,
                    quilos = a.a.a.a.a.a.a.vendasProduto.Sum(v => v.Quilos),
                })
                //litros de vendas neste cliente
                .Select(a => new
                {
                    a,
                    litros = a.a.a.a.a.a.a.a.vendasProduto.Sum(v => v.Litros),
                })
                //metros de vendas neste cliente
                .Select(a => new
                {
                    a,
                    metros = a.a.a.a.a.a.a.a.a.vendasProduto.Sum(v => v.Metros),
                })
                //valor1 de vendas do cliente
                .Select(a => new
                {
                    a,
                    valor1 = a.a.a.a.a.a.a.a.a.a.vendasProduto.Sum(v => v.Valor1),
                })
                //valor2 de vendas do cliente
                .Select(a => new
                {
                    a,
                    valor2 = a.a.a.a.a.a.a.a.a.a.a.vendasProduto.Sum(v => v.Valor2),
                })
                //valor3 de vendas do cliente
                .Select(a => new
                {
                    a,
                    valor3 = a.a.a.a.a.a.a.a.a.a.a.a.vendasProduto.Sum(v => v.Valor3),
                })
                //valor4 de vendas do cliente
                .Select(a => new
                {
                    a,
                    valor4 = a.a.a.a.a.a.a.a.a.a.a.a.a.vendasProduto.Sum(v => v.Valor4),
                })
                //valor5 de vendas do cliente
                .Select(a => new
                {
                    a,
                    valor5 = a.a.a.a.a.a.a.a.a.a.a.a.a.a.vendasProduto.Sum(v => v.Valor5),
                })
                //quantidade distinta de vendas
                //(conta venda distinta do cliente)
                .Select(a => new
                {
                    a,
                    pedidos = a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.g.Select(v => v.vendas.ID).Distinct().Count(),
                })
                // Ordena pelo nome do cliente
                .OrderBy(a => a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.g.Key.ClienteNome)
                //Le os itens agrupados acima gerando uma linha do relatório por cliente
                .Select(a =>
                {
                    // The number of .a hops in these reads matches how many Select steps were
                    // layered after each value was added. Inserting or removing a step shifts
                    // every path below it, as well as the path used in OrderBy.
                    var g = a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.g;
                    // Distinct sales of this client. The list is never empty, because a group only
                    // exists when at least one joined row had a sale.
                    var vendas = a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.vendas;
                    // One entry per joined row of the group, so it is used both for the per-client
                    // sums and for the last-sale value.
                    var vendasProduto = a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.a.vendasProduto;
                    // Latest emission date among the client's sales; it drives DataUltimaVenda,
                    // ValorUltimaVenda and UltimoRepresentante.
                    var dataUltimaCompra = a.a.a.a.a.a.a.a.a.a.a.a.a.a.dataUltimaCompra;
                    // Integer day count from the first purchase to the selected final date, reused
                    // for TempoDeVida, DiasEntrePedidos and ValorMedioPorMes.
                    var diasDesdePrimeiraCompra = a.a.a.a.a.a.a.a.a.a.a.a.a.diasDesdePrimeiraCompra;
                    var valor = a.a.a.a.a.a.a.a.a.a.a.a.valor;
                    var rentabilidade = a.a.a.a.a.a.a.a.a.a.a.rentabilidade;
                    // The quantity sum converted to double, used only for the quantity percentage.
                    var quantidade = a.a.a.a.a.a.a.a.a.a.quantidade;
                    var quilos = a.a.a.a.a.a.a.a.a.quilos;
                    var litros = a.a.a.a.a.a.a.a.litros;
                    var metros = a.a.a.a.a.a.a.metros;
                    var valor1 = a.a.a.a.a.a.valor1;
                    var valor2 = a.a.a.a.a.valor2;
                    var valor3 = a.a.a.a.valor3;
                    var valor4 = a.a.a.valor4;
                    var valor5 = a.a.valor5;
                    // Count of distinct sale IDs in the group, which is at least 1 for the same
                    // reason as the sales list. This keeps the divisions by pedidos in
                    // DiasEntrePedidos and TicketMedio off a zero divisor.
                    var pedidos = a.pedidos;

                    // ValorMedioPorMes counts months as days divided by 30 with a floor of one
                    // month: 9000 over 90 days gives 9000 / 3 = 3000, while 9000 over 15 days uses
                    // 1 and stays 9000. UltimoRepresentante takes the first row issued on the last
                    // sale date, so with two sales on that day the choice follows the order of
                    // rows in the group. That search always finds a row. PedidosPercentual divides
                    // by the count of all sales, which is at least 1 whenever any row is produced.
                    // Produtos counts distinct product IDs across the client's items.
                    return new RelatorioVendasClienteList
                    {
                        ClienteID = g.Key.ClienteID,
                        // nome
                        Nome = g.Key.ClienteNome,
                        // cidade
                        Cidade = g.Key.Cidade,
                        // estado
                        Estado = g.Key.Estado,
                        // cep
                        CEP = g.Key.CEP,
                        // cnpj
                        CNPJ = g.Key.CNPJ,
                        // email
                        Email = g.Key.Email,
                        // endereco
                        Endereco = g.Key.Endereco,
                        // bairro
                        Bairro = g.Key.Bairro,
                        // observacoes
                        Observacoes = g.Key.Observacoes,
                        // telefone
                        Telefone = g.Key.Telefone,
                        //campo1
                        Campo1 = g.Key.Campo1,
                        //campo2
                        Campo2 = g.Key.Campo2,
                        //campo3
                        Campo3 = g.Key.Campo3,
                        //campo4
                        Campo4 = g.Key.Campo4,
                        //campo5
                        Campo5 = g.Key.Campo5,
                        //tempo que esse cliente está comprando conosco
                        TempoDeVida = diasDesdePrimeiraCompra,
                        //média de dias entre os pedidos
                        DiasEntrePedidos = diasDesdePrimeiraCompra / pedidos,
                        //data da última venda
                        DataUltimaVenda = dataUltimaCompra,
                        //valor vendido na data da última venda
                        ValorUltimaVenda = CalculaValorUltimaVenda(vendas, vendasProduto, dataUltimaCompra),
                        // nomes dos representantes
                        Representantes = string.Join(", ", g.Select(c => c.representantes.Nome).Distinct().OrderBy(r => r)),
                        // ultimo representante
                        UltimoRepresentante = g.Where(x => x.vendas.Emissao == dataUltimaCompra)
                            .Select(x => x.representantes.Nome)
                            .FirstOrDefault(),
                        // quilos
                        Quilos = quilos,
                        //percentual quilos
                        QuilosPercentual = (float)(quilos / quilosTotal) * 100,
                        //litros
                        Litros = litros,
                        //percentual litros
                        LitrosPercentual = (float)(litros / litrosTotal) * 100,
                        //metros
                        Metros = metros,
                        //percentual metros
                        MetrosPercentual = (float)(metros / metrosTotal) * 100,
                        // valor
                        Valor = valor,
                        //valor percentual
                        ValorPercentual = valorTotal == 0 ? 0 : (float)(decimal.Divide(valor, valorTotal)) * 100,
                        //rentabilidade
                        Rentabilidade = rentabilidade,
                        //rentabilidade percentual
                        RentabilidadePercentual = rentabilidadeTotal == 0 ? 0 : (float)(decimal.Divide(rentabilidade, rentabilidadeTotal)) * 100,
                        //quantidade
                        Quantidade = vendasProduto.Sum(v => v.Quantidade),
                        //quantidade percentual
                        QuantidadePercentual = (float)(quantidade / quantidadeTotal) * 100,
                        //margem
                        Margem = valor == 0 ? 0 : (float)(rentabilidade / valor) * 100,
                        //ticket medio
                        TicketMedio = valor / pedidos,
                        //valorMedioPorMes
                        ValorMedioPorMes = valor / Math.Max(1, (decimal)diasDesdePrimeiraCompra / 30),
                        // valor 1
                        Valor1 = valor1,
                        //percentual valor1
                        Valor1Percentual = valor1Total == 0 ? 0 : (float)(decimal.Divide(valor1, valor1Total)) * 100,
                        // valor 2
                        Valor2 = valor2,
                        //percentual valor2
                        Valor2Percentual = valor2Total == 0 ? 0 : (float)(decimal.Divide(valor2, valor2Total)) * 100,
                        // valor 3
                        Valor3 = valor3,
                        //percentual valor3
                        Valor3Percentual = valor3Total == 0 ? 0 : (float)(decimal.Divide(valor3, valor3Total)) * 100,
                        // valor 4
                        Valor4 = valor4,
                        //percentual valor4
                        Valor4Percentual = valor4Total == 0 ? 0 : (float)(decimal.Divide(valor4, valor4Total)) * 100,
                        // valor 5
                        Valor5 = valor5,
                        //percentual valor5
                        Valor5Percentual = valor5Total == 0 ? 0 : (float)(decimal.Divide(valor5, valor5Total)) * 100,
                        // pedidos
                        Pedidos = pedidos,
                        //percentual pedidos
                        PedidosPercentual = (float)((decimal)pedidos / pedidosTotal) * 100,
                        //produtos
                        Produtos = g.Select(x => x.vendasproduto.ProdutoID).Distinct().Count(),
                    };
                });
        }

        /// <summary>
        /// Not set by Lista, so every row it builds starts out visible.
        /// </summary>
        public bool Visivel { get; set; } = true;
    }
        
}
