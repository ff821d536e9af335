/*
 * Builds the summary rows of a customer ABC curve report, one row per classification. The static
 * Lista method first computes grand totals over every product sale in the in-memory database. It
 * then returns a query that joins each classified customer to their sales and sale items, groups
 * them by classification, and sums each measure. Each sum is divided by its grand total for the
 * percentage, and by the group's distinct customer count for the average. The resulting objects
 * are plain property bags, and only DescricaoClassificacao is computed.
 */
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Views.Modulos.Clientes.CurvaABC.Visualizacoes
{
  /// <summary>
  /// One report row that holds the totals, shares and per-customer averages for a single ABC
  /// classification.
  /// </summary>
  public class RelatorioCurvaABCClienteStatusList
  {
    //Observações para os cálculos:
    //Todos os percentuais consideram a base total daquela informação, ou seja, para o que não possui venda
    //também é considerado.

    public eClassificacaoABC Classificacao { get; set; }

    /// <summary>
    /// Read-only text for display, taken from the enum's description through the GetDescription
    /// extension, so it always follows Classificacao.
    /// </summary>
    public string DescricaoClassificacao
    {
      get
      {
        return Classificacao.GetDescription();
      }
    }

    public int QuantidadeClientes { get; set; }
    /// <summary>
    /// Percentual fields hold fractions, not values multiplied by 100: 40 customers out of 200
    /// gives 0.2.
    /// </summary>
    public float PercentualClientes { get; set; }

    public decimal Valor { get; set; }
    public float PercentualValor { get; set; }

    public decimal Rentabilidade { get; set; }
    public float PercentualRentabilidade { get; set; }

    public double Quantidade { get; set; }
    public float PercentualQuantidade { get; set; }

    /// <summary>
    /// Media and Medio fields divide the group's sum by QuantidadeClientes, the distinct customers
    /// that have at least one sale item in the group.
    /// </summary>
    public decimal ValorMedioCliente { get; set; }
    public decimal RentabilidadeMediaCliente { get; set; }
    public double QuantidadeMediaCliente { get; set; }

    public double Quilos { get; set; }
    public float PercentualQuilos { get; set; }
    public double MediaQuilosCliente { get; set; }

    public double Litros { get; set; }
    public float PercentualLitros { get; set; }
    public double MediaLitrosCliente { get; set; }

    public double Metros { get; set; }
    public float PercentualMetros { get; set; }
    public double MediaMetrosCliente { get; set; }


    /// <summary>
    /// The five ValorN measures each repeat the same pattern of a sum, a share of the column's
    /// total and a per-customer average.
    /// </summary>
    public decimal Valor1 { get; set; }
    public float PercentualValor1 { get; set; }
    public decimal MediaValor1Cliente { get; set; }

    public decimal Valor2 { get; set; }
    public float PercentualValor2 { get; set; }
    public decimal MediaValor2Cliente { get; set; }

    public decimal Valor3 { get; set; }
    public float PercentualValor3 { get; set; }
    public decimal MediaValor3Cliente { get; set; }

    public decimal Valor4 { get; set; }
    public float PercentualValor4 { get; set; }
    public decimal MediaValor4Cliente { get; set; }

    public decimal Valor5 { get; set; }
    public float PercentualValor5 { get; set; }
    public decimal MediaValor5Cliente { get; set; }


    /// <summary>
    /// Every row built by Lista sets this to true.
    /// </summary>
    public bool Visivel { get; set; } //dummy


    /// <summary>
    /// Returns null when the database has no sales. The progress value 0.5 is reported before the
    /// query runs, because the grouping and sums only happen when the caller enumerates the result.
    /// </summary>
    public static IEnumerable<RelatorioCurvaABCClienteStatusList> Lista(Database virtualDatabase,
      IEnumerable<ClienteClassificacaoABC> clientesClassificacao,
      IProgress<double> progresso)
    {
      // Null arguments are rejected with ArgumentException, not ArgumentNullException, so callers
      // catching the latter will not see them.
      if (virtualDatabase == null)
        throw new ArgumentException("Banco obrigatório", "virtualDatabase");

      if (clientesClassificacao == null)
        throw new ArgumentException("Classificações de clientes obrigatória", "clientesClassificacao");

      if (!virtualDatabase.Vendas.Any())
        return null;

      if (clientesClassificacao == null)
        return null;

      // Counts every customer, including those with no sales or no classification, so
      // PercentualClientes is a share of the whole customer base.
      int totalClientes = virtualDatabase.Clientes.Count();

      //cálculos de totais para porcentagem
      decimal valorTotal = virtualDatabase.VendasProduto.Sum(s => s.Valor);
      decimal rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(s => s.Rentabilidade);
      double quantidadeTotal = virtualDatabase.VendasProduto.Sum(s => s.Quantidade);

      // The unit totals are converted to decimal, so the unit percentages below convert each
      // group's double sum to decimal before dividing.
      decimal quilosTotal = Convert.ToDecimal(virtualDatabase.VendasProduto.Sum(s => s.Quilos));
      decimal litrosTotal = Convert.ToDecimal(virtualDatabase.VendasProduto.Sum(s => s.Litros));
      decimal metrosTotal = Convert.ToDecimal(virtualDatabase.VendasProduto.Sum(s => s.Metros));

      decimal valor1Total = virtualDatabase.VendasProduto.Sum(s => s.Valor1);
      decimal valor2Total = virtualDatabase.VendasProduto.Sum(s => s.Valor2);
      decimal valor3Total = virtualDatabase.VendasProduto.Sum(s => s.Valor3);
      decimal valor4Total = virtualDatabase.VendasProduto.Sum(s => s.Valor4);
      decimal valor5Total = virtualDatabase.VendasProduto.Sum(s => s.Valor5);

      // The half-way mark is reported once the grand totals are done. The rest of the work runs
      // later, inside the returned query. Inner joins drop customers without sales, so a
      // classification with no sales produces no row. A customer with several sales appears once
      // per sale item, which is why the customer count uses Distinct. Rows are ordered by the
      // enum's underlying value.
      if (progresso != null)
        progresso.Report(0.50d);


      //Antecipando, isso me causa divisões por zero então por enquanto apenas
      //eu "defendo" as colunas que possuem o potencial de divisão por zero
      return
        from classificacoes in clientesClassificacao
        join clientes in virtualDatabase.Clientes on
            classificacoes.ClienteID equals clientes.ID
        join vendas in virtualDatabase.Vendas on
            clientes.ID equals vendas.ClienteID
        join vendasProduto in virtualDatabase.VendasProduto on
         vendas.ID equals vendasProduto.VendaID
        group new { clientes, vendasProduto, vendas } by classificacoes.Classificacao into g

        let quantidadeClientes = (from s in g
                                  select s.clientes.ID
        ).Distinct().Count()

        let valor = (from s in g
                     select s.vendasProduto.Valor
        ).Sum()

        let rentabilidade = (from s in g
                             select s.vendasProduto.Rentabilidade
        ).Sum()

        let quantidade = (from s in g
                          select s.vendasProduto.Quantidade
        ).Sum()

        let quilos = (from s in g
                      select s.vendasProduto.Quilos
        ).Sum()

        let litros = (from s in g
                      select s.vendasProduto.Litros
        ).Sum()

        let metros = (from s in g
                      select s.vendasProduto.Metros
        ).Sum()

        let valor1 = (from s in g
                      select s.vendasProduto.Valor1
        ).Sum()

        let valor2 = (from s in g
                      select s.vendasProduto.Valor2
        ).Sum()

        let valor3 = (from s in g
                      select s.vendasProduto.Valor3
        ).Sum()

        let valor4 = (from s in g
                      select s.vendasProduto.Valor4
        ).Sum()

        let valor5 = (from s in g
                      select s.vendasProduto.Valor5
        ).Sum()

        orderby g.Key

        select new RelatorioCurvaABCClienteStatusList()
        {
          // When a guarded total is zero the share becomes 0 rather than dividing. For example,
          // with valor 250 and valorTotal 1000, PercentualValor is 0.25. With 5 customers,
          // ValorMedioCliente is 50.
          Classificacao = g.Key,
          QuantidadeClientes = quantidadeClientes,
          PercentualClientes = (float)quantidadeClientes / (float)totalClientes,
          Valor = valor,
          PercentualValor = valorTotal == 0 ? 0 : (float)(valor / valorTotal),
          Rentabilidade = rentabilidade,
          PercentualRentabilidade = rentabilidadeTotal == 0 ? 0 : (float)(rentabilidade / rentabilidadeTotal),
          Quantidade = quantidade,
          PercentualQuantidade = (float)quantidade / (float)quantidadeTotal,
          ValorMedioCliente = valor / (decimal)quantidadeClientes,
          RentabilidadeMediaCliente = rentabilidade / (decimal)quantidadeClientes,
          QuantidadeMediaCliente = Convert.ToDouble(quantidade) / quantidadeClientes,
          Quilos = quilos,
          PercentualQuilos = quilosTotal == 0 ? 0 : (float)((decimal)quilos / quilosTotal),
          MediaQuilosCliente = quilos / quantidadeClientes,
          Litros = litros,
          PercentualLitros = litrosTotal == 0 ? 0 : (float)((decimal)litros / litrosTotal),
          MediaLitrosCliente = litros / quantidadeClientes,
          Metros = metros,
          PercentualMetros = metrosTotal == 0 ? 0 : (float)((decimal)metros / metrosTotal),
          MediaMetrosCliente = metros / quantidadeClientes,
          Valor1 = valor1,
          PercentualValor1 = valor1Total == 0 ? 0 : (float)(valor1 / valor1Total),
          MediaValor1Cliente = valor1 / (decimal)quantidadeClientes,
          Valor2 = valor2,
          PercentualValor2 = valor2Total == 0 ? 0 : (float)(valor2 / valor2Total),
          MediaValor2Cliente = valor2 / (decimal)quantidadeClientes,
          Valor3 = valor3,
          PercentualValor3 = valor3Total == 0 ? 0 : (float)(valor3 / valor3Total),
          MediaValor3Cliente = valor3 / (decimal)quantidadeClientes,
          Valor4 = valor4,
          PercentualValor4 = valor4Total == 0 ? 0 : (float)(valor4 / valor4Total),
          MediaValor4Cliente = valor4 / (decimal)quantidadeClientes,
          Valor5 = valor5,
          PercentualValor5 = valor5Total == 0 ? 0 : (float)(valor5 / valor5Total),
          MediaValor5Cliente = valor5 / (decimal)quantidadeClientes,
          Visivel = true
        };


    }
  }

}
