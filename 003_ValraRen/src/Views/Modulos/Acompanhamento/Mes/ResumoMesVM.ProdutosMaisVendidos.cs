/*
 * Ranks the month's products by summed sale value and publishes the top 15 as ranking-chart items
 * in ProdutosMaisVendidos, matching each sale to a product from ProdutosForaPeriodo.
 */
using System;
using System.Collections.Generic;
using ValraRen.VirtualDatabase.DataModel;
using LiveChartsCore.Defaults;
using ValraRen.VirtualDatabase;
using Cyreren.Helpers.Datas;
using ClosedXML.Excel;
using ValraRen.Controls.Charts.RankingChart;
using System.ComponentModel;
using System.Linq;
using ValraRen.Model;
using System.Windows.Media.Animation;
using System.Windows;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes
{
    public partial class ResumoMesVM : INotifyPropertyChanged
    {
        void PopularProdutosMaisVendidos(List<VendaProduto> vendasProdutosMes)
        {
            // The inner join drops sales whose ProdutoID has no match, and grouping by name merges
            // products that share a name. The top 15 totals are then reordered ascending.
            var lista = vendasProdutosMes.Join(_virtualDatabase.ProdutosForaPeriodo, x => x.ProdutoID, x => x.ID, (vendaProduto, produto) => new { vendaProduto, produto }).GroupBy(a => a.produto.Nome, _ => _.vendaProduto.Valor).Select(g =>
            new
            {
                Produto = g.Key,
                Valor = g.Sum(x => x)
            })
            .OrderByDescending(x => x.Valor)
            .Take(15).OrderBy(x => x.Valor).ToList();
            
            // Reverse turns the ascending list back to highest first. "C" uses the current
            // culture's currency format.
            ProdutosMaisVendidos = lista.Select(x => new RankingChartItem{Texto = x.Produto, Valor = Convert.ToDouble(x.Valor), ValorFormatado = x.Valor.ToString("C")}).Reverse().ToList();
        }
    }
}
