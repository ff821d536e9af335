/*
 * Builds one chart item from a yearly evolution record, pairing the current period's value with
 * the previous period and the same period a year earlier. CriarGraficoItem converts each value to
 * double, formats it with the class's formatter and wraps labels and numbers in PeriodoValor
 * objects. Differences against both comparison periods become signed EvolucaoValor texts using the
 * global value element's total format. The global selection type is read on every call.
 */
using ValraRen.Comum.Utils;
using Microsoft.Web.WebView2.Wpf;
using ValraRen.Models;
using ValraRen.Resources;
using ValraRen.Services;
using ValraRen.ViewModels.Modulos.Historico.EvolucaoVendas;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Exportacao;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using LiveCharts;
using Microsoft.Web.WebView2.Core;
using ValraRen.Utils.Chamadas.Graficos.Models;
using Newtonsoft.Json;
using ValraRen.Utils.Chamadas.Graficos.Tipos.EvolucaoVendasGrafico;
using ValraRen.Misc;
using Microsoft.Win32;
using ValraRen.Data;
using ClosedXML.Excel;
using Cyreren.Helpers.Exceptions;
using ValraRen.Apresentacao;
using System.Windows.Media.TextFormatting;
using ValraRen.Comum;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    /// <summary>
    /// Interação lógica para EvolucaoVendasView.xaml
    /// </summary>
    public partial class EvolucaoVendasView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        private sealed partial class ConstrutorGraficoItem
        {
            internal GraficoItem CriarGraficoItem(EvolucaoItemComAno evolucao)
            {
                var valorAtualFormatado = formatter(Convert.ToDouble(evolucao.Valor));

                var atual = new PeriodoValor(evolucao.Periodo, evolucao.Periodo.ToString(), evolucao.Periodo.ToShortString(), Convert.ToDouble(evolucao.Valor), valorAtualFormatado);

                // A missing previous value yields null for the previous period and its difference,
                // not a zero comparison.
                var valorAnteriorFormatado = evolucao.ValorAnterior == null ? null : formatter(Convert.ToDouble(evolucao.ValorAnterior));

                var anterior = evolucao.ValorAnterior == null ? null : new PeriodoValor(evolucao.PeriodoAnterior, evolucao.PeriodoAnterior.ToString(), evolucao.PeriodoAnterior.ToShortString(), Convert.ToDouble(evolucao.ValorAnterior), valorAnteriorFormatado);

                // Null when there is no year-ago value or the global selection type is Ano, even
                // if a year-ago value exists.
                var anoAnterior = evolucao.ValorAnoAnterior == null || (ValraRen.Comum.EstadoGlobal.ElementoSelecao.TipoElemento == ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.Ano) ? null : new PeriodoValor(evolucao.PeriodoAnoAnterior, evolucao.PeriodoAnoAnterior.ToString(), evolucao.PeriodoAnoAnterior.ToShortString(), Convert.ToDouble(evolucao.ValorAnoAnterior), formatter(Convert.ToDouble(evolucao.ValorAnoAnterior)));

                var diferenca = evolucao.ValorAnterior == null ? (double?)null : Convert.ToDouble(evolucao.Valor) - Convert.ToDouble(evolucao.ValorAnterior);

                // diferenca.Value is reached only when ValorAnterior is present, the same case in
                // which diferenca was computed. Example: Valor 120 and ValorAnterior 100 give 20
                // and the text "+ " followed by FormatoTotal(20). A negative difference gets no
                // prefix, so its text starts with a space.
                var evolucaoValor = evolucao.ValorAnterior == null ? null : new EvolucaoValor(diferenca.Value, $"{(diferenca >= 0 ? "+" : "")} {ValraRen.Comum.EstadoGlobal.ElementoValor.FormatoTotal(diferenca.Value)}", evolucao.Evolucao);

                // The 0 fallback is never shown, because the next line returns null under that
                // same condition.
                var diferencaAnoAnterior = evolucao.ValorAnoAnterior == null ? 0 : Convert.ToDouble(evolucao.Valor) - Convert.ToDouble(evolucao.ValorAnoAnterior);

                var evolucaoAnoAnterior = evolucao.ValorAnoAnterior == null || (ValraRen.Comum.EstadoGlobal.ElementoSelecao.TipoElemento == ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.Ano) ? null : new EvolucaoValor(diferencaAnoAnterior, $"{(diferencaAnoAnterior >= 0 ? "+" : "")} {ValraRen.Comum.EstadoGlobal.ElementoValor.FormatoTotal(diferencaAnoAnterior)}", evolucao.EvolucaoAnoAnterior);

                return new GraficoItem(atual, anterior, anoAnterior, evolucaoValor, evolucaoAnoAnterior);
            }
        }
    }
}
