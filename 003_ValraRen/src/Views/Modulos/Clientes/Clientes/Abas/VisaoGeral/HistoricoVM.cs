/*
 * Builds the data behind a client's overview tab. AtualizaAsync keeps only the selected period's
 * sales for one client, joins their product lines and sums their value. It then loads a monthly
 * column chart and a list of indicator cards at the same time, and finally fills the parameter
 * objects for the value, status and rating cards. AtualizaAsync must run first, since the chart,
 * indicators and ObterValor read the database it stores in _virtualDatabase. Property setters skip
 * unchanged values before raising PropertyChanged, and some also notify dependent properties such
 * as ExibeAvaliacao and Series.
 */
using LiveChartsCore;
using LiveChartsCore.Kernel;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Status;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.ValorTotal;
using ValraRen.Views.Modulos.Representantes.Representantes.TodosOsValores;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

namespace Views.Modulos.Clientes.Clientes.Abas.VisaoGeral;

public partial class HistoricoVM : INotifyPropertyChanged
{
    /// <summary>
    /// Bound as the Values of the column series. CarregaSeries clears and refills this same
    /// instance, so every series built by GetSeries points at the current data.
    /// </summary>
    private readonly ObservableCollection<decimal> _seriesVendas = [];
    /// <summary>
    /// Set at the start of AtualizaAsync and read later by LoadGraficoEvolucaoDia, LoadIndicadores
    /// and ObterValor.
    /// </summary>
    private ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;
    private bool _ehPeriodoCompleto;
    private bool _semVendas;
    private decimal _valorTotal;
    private List<Axis> _xAxes;
    private List<Axis> _yAxes;
    private bool _graficoVendasCarregado;
    private Periodo[] _ultimosDias = [];
    private List<Indicador> _indicadores = [];
    private ValorTotalParams _valorTotalParams;
    private StatusParams _statusParams;
    private AvaliacaoParams _avaliacaoParams;

    public bool EhPeriodoCompleto
    {
        get => _ehPeriodoCompleto;
        private set
        {
            if (_ehPeriodoCompleto == value) { return; }
            _ehPeriodoCompleto = value;
            // ExibeAvaliacao is computed from this flag, so its binding is notified as well.
            OnPropertyChanged(nameof(ExibeAvaliacao));
            OnPropertyChanged(nameof(EhPeriodoCompleto));
        }
    }

    public bool SemVendas
    {
        get => _semVendas;
        private set
        {
            if (_semVendas == value) { return; }
            _semVendas = value;
            OnPropertyChanged(nameof(SemVendas));
        }
    }

    public decimal ValorTotal
    {
        get => _valorTotal;
        private set
        {
            if (decimal.Equals(_valorTotal, value)) { return; }
            _valorTotal = value;
            // ExibeAvaliacao also depends on ValorTotal, so it is notified alongside it.
            OnPropertyChanged(nameof(ExibeAvaliacao));
            OnPropertyChanged(nameof(ValorTotal));
        }
    }

    /// <summary>
    /// O card de avaliação só será exibido se o valor total do cliente for maior que 0 (zero) e se for o período
    /// completo.
    /// </summary>
    public bool ExibeAvaliacao => ValorTotal != 0 && EhPeriodoCompleto;
    /// <summary>
    /// A new series object is built on every read, always around the same _seriesVendas collection.
    /// The XAxes setter raises Series so the data label formatter picks up the new labels.
    /// </summary>
    public ISeries[] Series => GetSeries();

    public List<Axis> XAxes
    {
        get => _xAxes;
        set
        {
            // List Equals compares references, so assigning a new list always notifies, even when
            // its contents are equal.
            if (Equals(_xAxes, value)) { return; }
            _xAxes = value;
            OnPropertyChanged(nameof(Series));
            OnPropertyChanged(nameof(XAxes));
        }
    }

    public List<Axis> YAxes
    {
        get => _yAxes;
        set
        {
            if (Equals(_yAxes, value)) { return; }
            _yAxes = value;
            OnPropertyChanged(nameof(YAxes));
        }
    }

    public bool GraficoVendasCarregado
    {
        get => _graficoVendasCarregado;
        private set
        {
            if (_graficoVendasCarregado == value) { return; }
            _graficoVendasCarregado = value;
            OnPropertyChanged(nameof(GraficoVendasCarregado));
        }
    }

    public Periodo[] UltimosDias
    {
        get => _ultimosDias;
        private set
        {
            if (Equals(_ultimosDias, value)) { return; }
            _ultimosDias = value;
            OnPropertyChanged(nameof(UltimosDias));
        }
    }

    public List<Indicador> Indicadores
    {
        get => _indicadores;
        private set
        {
            if (Equals(_indicadores, value)) { return; }
            _indicadores = value;
            OnPropertyChanged(nameof(Indicadores));
        }
    }

    public ValorTotalParams ValorTotalParams
    {
        get => _valorTotalParams;
        private set
        {
            if (Equals(_valorTotalParams, value)) { return; }
            _valorTotalParams = value;
            OnPropertyChanged(nameof(ValorTotalParams));
        }
    }

    public StatusParams StatusParams
    {
        get => _statusParams;
        private set
        {
            if (Equals(_statusParams, value)){ return;}
            _statusParams = value;
            OnPropertyChanged(nameof(StatusParams));
        }
    }

    public AvaliacaoParams AvaliacaoParams
    {
        get => _avaliacaoParams;
        private set
        {
            if (Equals(_avaliacaoParams, value)) { return; }
            _avaliacaoParams = value;
            OnPropertyChanged(nameof(AvaliacaoParams));
        }
    }

    public async Task AtualizaAsync(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase, ValraRen.VirtualDatabase.DataModel.Cliente cliente)
    {
        _virtualDatabase = virtualDatabase;
        // True only when both selected bounds match the allowed period exactly. For example,
        // moving the final date back by one day makes this false, which hides the rating card.
        EhPeriodoCompleto = virtualDatabase.DataInicialSelecionada == virtualDatabase.PeriodoPermitido.Inicial
                            &&
                            virtualDatabase.DataFinalSelecionada == virtualDatabase.PeriodoPermitido.Final;

        var vendas = virtualDatabase.Vendas.Where(venda => venda.ClienteID == cliente.ID).ToList();
        // A client with no sales only gets SemVendas set. ValorTotal, the chart, the indicators
        // and the parameter objects are not reset here, so they keep the values from the previous
        // call.
        if (vendas.Count == 0)
        {
            SemVendas = true;
            return;
        }

        // Task.FromResult runs the join synchronously before the await. Only product lines whose
        // VendaID matches one of this client's sales are kept, and a sale with several lines
        // contributes all of them.
        var vendasProdutos = await Task.FromResult(
                                                   (from venda in vendas
                                                    join vendaProduto in virtualDatabase.VendasProduto on venda.ID
                                                        equals vendaProduto.VendaID
                                                    select vendaProduto).ToList());

        // Sums every joined product line, so the total covers all items of all of the client's
        // sales in the period.
        ValorTotal = vendasProdutos.Sum(x => x.Valor);

        // Reads TodasVendas instead of Vendas, so the first order date can fall before the
        // selected period.
        var dataPrimeiroPedidoCliente = virtualDatabase.TodasVendas
                                                       .Where(x => x.ClienteID == cliente.ID)
                                                       .Min(x => x.Emissao);

        // The indicators' click text reads it.
        StatusUltimosMeses = StatusMes.UltimosMeses(virtualDatabase, cliente.ID, ConfiguracoesAtividade.GetFromPreferences(), Preferencias.GetPreferencias().DesconsiderarDevolucoes);

        // Chart and indicators load concurrently and both read the same lists. If the client has
        // sales but no product lines, LoadIndicadores throws, the await rethrows, and the steps
        // below are skipped.
        await Task.WhenAll([
            LoadGraficoEvolucaoDia(vendas, vendasProdutos),
            LoadIndicadores(vendas, vendasProdutos),
        ]);

        // Built only after both loads finish, reusing the filtered lists so the cards do not query
        // again.
        ValorTotalParams = new ValorTotalParams
        {
            ValorTotal = ValorTotal,
            Vendas = vendas,
            VendasProdutos = vendasProdutos,
            DataPrimeiroPedidoCliente = dataPrimeiroPedidoCliente
        };

        StatusParams = new StatusParams
        {
            Vendas = vendas,
            VendasProdutos = vendasProdutos,
            Representantes = virtualDatabase.Representantes,
            DataSelecionadaFinal = virtualDatabase.DataFinalSelecionada,
        };

        AvaliacaoParams = new AvaliacaoParams
        {
            VirtualDatabase = virtualDatabase,
            Cliente = cliente,
            Vendas = vendas,
            VendasProdutos = vendasProdutos,
        };

        // Cleared last, so the tab switches away from the empty state only after everything above
        // has loaded.
        SemVendas = false;
    }

    private ISeries[] GetSeries()
    {
        // The fill color is parsed from the application resource "CorPadrao". The data label uses
        // the column's secondary coordinate as an index into the X axis labels: the third column,
        // index 2, shows the third label. An empty string is used when there are no axes or
        // labels.
        ColumnSeries<decimal> serie = new()
        {
            Name = "Valor",
            Values = _seriesVendas,
            Fill = new SolidColorPaint(SkiaSharp.SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString())),
            Padding = 1,
            ZIndex = 2,
            YToolTipLabelFormatter = value => value.Coordinate.PrimaryValue.ToString("C"),
            DataLabelsFormatter = value => XAxes?[0]?.Labels?[Convert.ToInt32(value.Coordinate.SecondaryValue)] ?? ""
        };

        return [serie];
    }

    private async Task LoadGraficoEvolucaoDia(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        // Without a database, or when PossuiValor is false, nothing is loaded and
        // GraficoVendasCarregado keeps its previous value.
        if (_virtualDatabase == null
            ||
            !_virtualDatabase.PossuiValor)
        {
            return;
        }

        // Runs on the thread pool, so the property setters inside raise PropertyChanged from that
        // thread.
        await Task.Run(() =>
        {
            var valor = new Valor(_virtualDatabase);
            // Returns (periodo, valor) pairs covering the selected range, with Mes.GetMes passed
            // as the function that builds each period.
            var evolucao = EvolucaoServices.GetEvolucao(
                                                        vendas,
                                                        vendasProdutos,
                                                        Cyreren.Helpers.Datas.Mes.GetMes,
                                                        _virtualDatabase.DataInicialSelecionada,
                                                        _virtualDatabase.DataFinalSelecionada,
                                                        valor
                                                       );

            // Stores the periods in the same order as the chart values.
            UltimosDias = evolucao.Select(x => x.periodo).ToArray();

            CarregaAxis(evolucao.Select(x => x.periodo), evolucao.Select(x => x.valor));
            CarregaSeries(evolucao.Select(x => x.valor));

            GraficoVendasCarregado = true;
        });
    }

    private void CarregaAxis(IEnumerable<Periodo> periodos, IEnumerable<decimal> todosOsValores)
    {
        XAxes =
        [
            new Axis
            {
                // Each label is the abbreviated month name of the period's start, a slash and its
                // year.
                Labels = periodos.Select(x => $"{DateTimeHelpers.GetNomeMesAbreviado(x.Inicial.Month)}/{x.Inicial.Year}").ToArray(),
                LabelsPaint = new SolidColorPaint
                {
                    Color = SkiaSharp.SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                    FontFamily = Application.Current.FindResource("DemiBold").ToString(),
                    IsAntialias = true
                },
                TextSize = 11,
                NamePadding = new LiveChartsCore.Drawing.Padding(0, -10, 0, 0),
                SeparatorsPaint = new SolidColorPaint(SkiaSharp.SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))))
            }
        ];

        // The Y axis starts at the lowest value only when that value is negative, otherwise at
        // zero. With values -150, 40 and 300 it starts at -150; with 40 and 300 it starts at 0.
        var min = Convert.ToDouble(todosOsValores.Min(x => x));

        YAxes =
        [
            new Axis
            {
                Labeler = valor => valor.ToString("C"),
                LabelsPaint = new SolidColorPaint
                {
                    Color = SkiaSharp.SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                    FontFamily = Application.Current.FindResource("DemiBold").ToString(),
                    IsAntialias = true
                },
                TextSize = 11,
                MinLimit = min < 0 ? min : 0,
                SeparatorsPaint = new SolidColorPaint(SkiaSharp.SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))))
            }
        ];
    }

    private void CarregaSeries(IEnumerable<decimal> valores)
    {
        // Refilled in place rather than replaced, because the series holds a reference to this
        // collection.
        _seriesVendas.Clear();
        _seriesVendas.AddRange(valores);
    }

    private async Task LoadIndicadores(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        // Both checks throw ArgumentNullException for empty lists as well as for null.
        if (vendas == null || vendas.Count == 0) { throw new ArgumentNullException(nameof(vendas)); }
        if (vendasProdutos == null || vendasProdutos.Count == 0) { throw new ArgumentNullException(nameof(vendasProdutos)); }

        // Element types that never appear as indicator cards on this tab.
        eTipoSelecao[] naoExibir =
        [
            eTipoSelecao.Rentabilidade,
            eTipoSelecao.TempoDeVidaCliente,
            eTipoSelecao.FrequenciaCompraClienteDia,
            eTipoSelecao.Valor,

            eTipoSelecao.Pedido,
            eTipoSelecao.ItemDePedido,
            eTipoSelecao.Produto,
            eTipoSelecao.PedidosPorCliente,
            eTipoSelecao.RentabilidadePorCliente,
            eTipoSelecao.ValorMensalPorCliente,
            eTipoSelecao.TicketMedio,
            eTipoSelecao.LTV
        ];

        // Keeps elements the user has access to, except the categories Nenhuma, Cliente and
        // CaracteristicaDeCliente and the types listed above. Totals are computed in parallel with
        // PLINQ, which does not keep input order, so the result is sorted by each type's GetOrder
        // afterwards.
        Indicadores = await Task.Run(() => ElementoFactory.GetElementos(_virtualDatabase)
                                                          .Where(x => x.PossuiAcesso
                                                              && x.CategoriaElemento != eCategoriaElemento.Nenhuma
                                                              && x.CategoriaElemento != eCategoriaElemento.Cliente
                                                              && x.CategoriaElemento != eCategoriaElemento.CaracteristicaDeCliente
                                                              && !naoExibir.Contains(x.TipoElemento))
                                                          .AsParallel()
                                                          .Select(x =>
                                                          {
                                                              // A total of exactly 1 uses the singular name; any
                                                              // other total, including 0, uses the plural. The
                                                              // background color is the element color at 20%
                                                              // opacity.
                                                              var total = x.GetTotal(vendas, vendasProdutos);

                                                              return new Indicador(
                                                                       total != 1 ? x.NomePlural : x.NomeSingular,
                                                                       x.Cor,
                                                                       x.Cor.ApplyOpacity(0.2),
                                                                       x.Icone,
                                                                       ObterValor(x, total, vendas, vendasProdutos),
                                                                       x.Descricao,
                                                                       x.TipoElemento,
                                                                       CarregarStatusUltimosMeses(x, total)
                                                                   );
                                                          })
                                                          .OrderBy(tipo => tipo.TipoSelecao.GetOrder())
                                                          .ToList());
    }

    /// <summary>
    /// When the element maps to a database entity and the total is exactly 1, the card shows that
    /// single entity's Nome instead of a count. For example, a client served by one representative
    /// sees that representative's name. Any other case uses the element's own total format.
    /// </summary>
    private string ObterValor(IElemento elemento, double valor, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        if (elemento.TipoBanco != null && valor == 1)
        {
            return EntidadeFactory.GetNovaInstanciaDeEntidade(elemento.TipoBanco.Value)
                                 .Lista(_virtualDatabase, vendasProdutos, vendas)
                                 .First().Nome;
        }

        return elemento.FormatoTotal(valor);
    }

    protected void OnPropertyChanged(string propertyName)
    {
        // The null-conditional call means nothing happens when no handler is attached.
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    public event PropertyChangedEventHandler PropertyChanged;
}
