/*
 * Turns a list of period evolution items into table rows, column headers, chart values and a
 * forecast series, and handles this view's selection, display-mode, help, splitter and shutdown
 * events. PreencheTabela calls FormataColunas first, so the headers are rebuilt before the rows,
 * and both read ElementoValor and ElementoSelecao. Selecting rows produces one Periodo that runs
 * from the earliest to the latest selected period, raised through DataSelecionada. Dispose and
 * Unloaded both go through EncerraModulo, so the period, value and chart choices can be saved to
 * preferences more than once.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using Environment = System.Environment;
using Microsoft.Win32;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    public partial class EvolucaoVendasView : IModulo
    {
        private void PreencheTabela(List<EvolucaoItemComAno> evolucao)
        {
            // Without a value element, Tabela keeps its previous rows and the headers are left
            // untouched.
            if (ElementoValor == null)
            {
                return;
            }

            FormataColunas(evolucao);

            // Zero is converted to the element's runtime value type, so substitutes for missing
            // comparisons have the same type as real values.
            var valorZero = Convert.ChangeType(0, ElementoValor.Type);

            // Dynamic subtraction works for whichever numeric type Valor holds; for example, Valor
            // 150 and ValorAnterior 120 give a difference of 30. When there is no previous period
            // or no prior-year value, the difference and prior-year columns fall back to zero, and
            // each raw value is paired with its FormatoTotal text.
            Tabela = (from item in evolucao
                      let diferenca = item.ValorAnterior == null ? valorZero : (object)((dynamic)item.Valor - (dynamic)item.ValorAnterior)
                      let diferencaAno = item.ValorAnoAnterior == null ? valorZero : (object)((dynamic)item.Valor - (dynamic)item.ValorAnoAnterior)
                      select new ItemTabela(item.Periodo, item.Valor, ElementoValor.FormatoTotal(Convert.ToDouble(item.Valor)), item.Evolucao, diferenca, ElementoValor.FormatoTotal(Convert.ToDouble(diferenca)), item.ValorAnoAnterior ?? valorZero, ElementoValor.FormatoTotal(Convert.ToDouble(item.ValorAnoAnterior ?? 0)), item.EvolucaoAnoAnterior, diferencaAno, ElementoValor.FormatoTotal(Convert.ToDouble(diferencaAno)))).ToList();
        }

        private void FormataColunas(List<EvolucaoItemComAno> evolucao)
        {
            // With no VirtualDatabase, the headers and EvolucaoAnoVisivel keep their earlier
            // state.
            if (VirtualDatabase == null)
            {
                return;
            }
            EstiloColunaValor = ElementoValor.GetEstiloColuna();
            EstiloColunaValorRight = ElementoValor.GetEstiloColunaBorderRight();

            var quantidadePeriodos = evolucao.Count;
            // A count of exactly 1 uses the singular name and any other count, including 0, uses
            // the plural; the name is lowercased after the formatted count.
            var periodoStr = quantidadePeriodos == 1 ? ElementoSelecao.NomeSingular : ElementoSelecao.NomePlural;

            PeriodoHeader = new ColunaTotal(ElementoSelecao.NomeSingular, quantidadePeriodos.FormatAsNumeric() + " " + periodoStr.ToLower());

            // The header total comes from ElementoValor.GetTotal rather than from summing the rows
            // passed in.
            var valorTotal = ElementoValor.FormatoTotal(ElementoValor.GetTotal());
            ValorHeader = new ColunaTotal(ElementoValor.NomePlural, valorTotal, ElementoValor.EstiloTotalColuna, eCorDestaque.Valor);
            // Evolution and difference columns show "-" as their total because no aggregate is
            // computed for them.
            EvolucaoHeader = new ColunaTotal("Evolução sobre " + ElementoSelecao.NomeSingular.ToLower() + " anterior", "-", eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            DiferencaHeader = new ColunaTotal("Diferença", "-", ElementoValor.EstiloTotalColuna, eCorDestaque.KPI);

            // For Ano and Semana the prior-year columns are hidden and their headers are not
            // rebuilt, so the old header objects remain.
            if (TipoPeriodo is PopupSelecao.eTipoSelecao.Ano or PopupSelecao.eTipoSelecao.Semana)
            {
                EvolucaoAnoVisivel = false;
                return;
            }

            EvolucaoAnoVisivel = true;

            ValorAnoAnteriorHeader = new ColunaTotal("Ano anterior", "-", ElementoValor.EstiloTotalColuna, eCorDestaque.Valor);
            EvolucaoAnoAnteriorHeader = new ColunaTotal("Evolução sobre ano anterior", "-", eEstiloTotalColuna.Percentual, eCorDestaque.KPI);
            DiferencaAnoHeader = new ColunaTotal("Diferença ", "-", ElementoValor.EstiloTotalColuna, eCorDestaque.KPI);
        }

        private static async Task<IEnumerable<EntidadeVendaProduto>> GetEntidadeVendaProduto(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase, PopupSelecao.eTipoSelecao tipoAnalise)
        {
            // The element chosen for the analysis type decides which database entity is created;
            // an element without a TipoBanco raises an exception before any data is loaded.
            var elementoPrincipal = ElementoFactory.GetElemento(tipoAnalise, virtualDatabase);

            var tipoBanco = elementoPrincipal.TipoBanco;
            if (tipoBanco == null)
            {
                throw new Exception("Tipo de banco não suportado");
            }

            var entidade = ValraRen.VirtualDatabase.Services.EntidadeFactory.GetNovaInstanciaDeEntidade(tipoBanco.Value);

            return await entidade.GetVendasProdutosAsync(virtualDatabase, true);
        }

        private async Task SaveExcelFile(string caminho)
        {
            if (dataGrid == null)
            {
                throw new ArgumentException(paramName: nameof(dataGrid), message: "Datagrid obrigatório");
            }

            // The DataTable is built from the grid's columns over the current Tabela, and it stays
            // alive until the awaited write has finished.
            using var dataTable = dataGrid.ToDataTable(Tabela);
            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }

        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();
            preferencias.Evolucao_RelatorioPeriodo_TipoPesquisa = TipoPeriodo;
            preferencias.Evolucao_RelatorioPeriodo_ValorPesquisa = TipoValor;
            preferencias.Evolucao_RelatorioPeriodo_TipoGrafico = TipoGrafico;
            preferencias.Salvar();
        }

        private void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (sender is not DataGrid datagrid)
            {
                return;
            }

            // Cast throws if any selected item is not an ItemTabela.
            var itensSelecionados = datagrid.SelectedItems.Cast<ItemTabela>().ToList();

            if (itensSelecionados == null || itensSelecionados.Count == 0)
            {
                // An empty selection raises the event with null arguments, signalling that nothing
                // is selected.
                DataSelecionada.Invoke(this, null);
                return;
            }

            // Min and Max rely on Periodo's ordering, so a non-contiguous selection still spans
            // the full range; selecting the first and third rows yields a period from the first
            // row's Inicial to the third row's Final, described as "first à third".
            var primeiraData = itensSelecionados.Min(x => x.Periodo);
            var ultimaData = itensSelecionados.Max(x => x.Periodo);

            // If either bound comes back null, no event is raised and any earlier selection stays
            // in effect.
            if (primeiraData == null || ultimaData == null)
            {
                return;
            }

            var descricao = itensSelecionados.Count == 1 ? primeiraData.ToString() : $"{primeiraData} à {ultimaData}";

            var periodo = new Periodo(primeiraData.Inicial, ultimaData.Final);
            DataSelecionada.Invoke(this, new DataSelecionadaRelatorioEventArgs(descricao, periodo));
        }

        private string GetDescricaoDetalhamento(PopupSelecao.eTipoSelecao tipoPeriodo)
        {
            // Semana and Mes break down into days, while Bimestre through Ano break down into
            // months; any other type returns null instead of a label.
            var tipoDetalhamento = tipoPeriodo switch
            {
                PopupSelecao.eTipoSelecao.Semana => "dias",
                PopupSelecao.eTipoSelecao.Mes => "dias",
                PopupSelecao.eTipoSelecao.Bimestre => "meses",
                PopupSelecao.eTipoSelecao.Trimestre => "meses",
                PopupSelecao.eTipoSelecao.Semestre => "meses",
                PopupSelecao.eTipoSelecao.Ano => "meses",
                _ => null,
            };

            return tipoDetalhamento == null ? null : "Visualizar " + tipoDetalhamento;
        }

        private List<TipoGraficoItem> GetTiposGraficos()
        {
            // FindResource throws if the icon key is not in the application resources.
            return new List<TipoGraficoItem>
        {
            new TipoGraficoItem
            {
                Imagem = (ImageSource)Application.Current.FindResource("IconeTipoGraficoEvolucaoValor"),
                TipoGrafico = eTipoGrafico.Total,
                Nome = "Total por período",
                Descricao = "Exibe o valor total de cada período."
            },
            new TipoGraficoItem
            {
                Imagem = (ImageSource)Application.Current.FindResource("IconeTipoGraficoEvolucaoDiferenca"),
                TipoGrafico = eTipoGrafico.Diferenca,
                Nome = "Evolução",
                Descricao = "Exibe a diferença de cada período em relação ao período anterior."
            }
        };
        }

        private void ExibirGraficoRelatorio_Checked(object sender, RoutedEventArgs e)
        {
            // Each handler acts only when its own control is the checked one, so a toggle being
            // unchecked never changes the display mode.
            if (ExibirGraficoRelatorio?.IsChecked == true)
            {
                AtualizarExibicao(eTipoExibicao.GraficoERelatorio);
            }
        }

        private void ExibirGrafico_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirGrafico?.IsChecked == true)
            {
                AtualizarExibicao(eTipoExibicao.Grafico);
            }
        }

        private void ExibirRelatorio_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirRelatorio?.IsChecked == true)
            {
                AtualizarExibicao(eTipoExibicao.Relatorio);
            }
        }

        private void AtualizarExibicao(eTipoExibicao tipoExibicao)
        {
            // GraficoERelatorio is the only mode that makes both areas visible.
            GraficoVisivel = tipoExibicao is eTipoExibicao.GraficoERelatorio or eTipoExibicao.Grafico;
            RelatorioVisivel = tipoExibicao is eTipoExibicao.GraficoERelatorio or eTipoExibicao.Relatorio;
        }

        public void Dispose()
        {
            EncerraModulo();
        }

        private void PrevisaoAjuda_Click(object sender, RoutedEventArgs e)
        {
            // After the message box is closed, the help page opens in the default browser through
            // shell execution.
            MessageBox.Show("Será aberta uma janela em seu navegador com informações sobre a previsão.", "Ajuda", MessageBoxButton.OK, MessageBoxImage.Information);
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("https://www.fabricante.example/manual/usuario/recursos/previsao/?utm_source=bi-configuracoes") { UseShellExecute = true });
        }

        private void GridSplitter_DragCompleted(object sender, DragCompletedEventArgs e)
        {
            var height = ContainerGrafico.ActualHeight;
            var heightTotal = ContainerRelatorio.ActualHeight;

            // The saved ratio is the chart height divided by the report container height; for
            // example, 300 over 600 stores 0.5.
            var proporcao = height / heightTotal;
            var preferencias = Preferencias.GetPreferencias();
            preferencias.Evolucao_RelatorioPeriodo_ProporcaoGrafico = proporcao;
            preferencias.Salvar();
        } 
        private void Modulo_Unloaded(object sender, RoutedEventArgs e)
        {
            EncerraModulo();
        }

        private void EncerraModulo()
        {
            // When there is no recommendation object, only the preferences are saved.
            _tiposRecomendacao?.FinalizaUsoTipo();
            SalvaPreferencias();
        }
    }

    public partial class EvolucaoVendasView
    {
        private double GetValorGrafico(GraficoItem graficoItem)
        {
            if (TipoGrafico == eTipoGrafico.Total)
            {
                // In Total mode the bar shows the current period's own value.
                return graficoItem.PeriodoAtual.Valor;
            }

            // In the other mode the bar shows the evolution value, or 0 when a period has no
            // evolution data.
            return graficoItem.EvolucaoPeriodo?.Valor ?? 0;
        }

        internal static SKColor GetCorPrevisaoIA()
        {
            // The brush text comes as "#RRGGBB" or "#AARRGGBB"; the colour channels are kept and
            // the alpha is forced to EE.
            var cor = ((SolidColorBrush)Application.Current.TryFindResource("CorIA")).ToString();

            cor = cor.Replace("#", "");
            if (cor.Length == 6)
            {
                cor = "#EE" + cor;
            }
            else
            {
                // For the eight-digit form, the first two characters after removing "#" are the
                // old alpha and are dropped; "AARRGGBB" becomes "#EERRGGBB".
                cor = "#EE" + cor.Substring(2, cor.Length - 2);
            }

            return SKColor.Parse(cor);
        }

        internal static List<decimal?> GetDadosPrevisao(decimal? previsao, int quantidadePeriodos)
        {
            if (previsao == null)
            {
                // A null forecast gives a null series rather than a list of nulls.
                return null;
            }
            else
            {
                var dadosPrevisao = new List<decimal?>();
                // Only the last slot carries the forecast; with 500 and 4 periods the list is
                // null, null, null, 500. A count below 1 makes Enumerable.Repeat throw, because it
                // is given a negative count.
                dadosPrevisao.AddRange(Enumerable.Repeat<decimal?>(null, quantidadePeriodos - 1));
                dadosPrevisao.Add(previsao.Value);
                return dadosPrevisao;
            }
        }
    }
}
