/*
 * Loads a customer summary for a tooltip whenever its customer ID or database property changes.
 * Each change runs AtualizaAsync, which cancels any earlier run, copies both properties on the UI
 * thread and then queries the in-memory database on a worker thread. The worker fills the name,
 * total sale value, first purchase date and its age, average monthly revenue, activity status and
 * latest representative. Carregando is set while a run is in progress and is cleared when the
 * worker finishes without throwing.
 */
#nullable enable

using System.ComponentModel;
using System.Windows;
using Cyreren.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls.TagAtividade;
using Serilog;

namespace ValraRen.Views.Controls.ToolTip.ToolTipCliente;

public partial class ToolTipClienteControl : System.Windows.Controls.ToolTip, INotifyPropertyChanged
{

    /// <summary>
    /// Both dependency properties share OnParametrosChanged, so setting either one starts a new
    /// load.
    /// </summary>
    public static readonly DependencyProperty ClienteIDProperty =
        DependencyProperty.Register(nameof(ClienteID), typeof(int), typeof(ToolTipClienteControl), new FrameworkPropertyMetadata(default(int), FrameworkPropertyMetadataOptions.None, OnParametrosChanged));

    public int ClienteID
    {
        get => (int)GetValue(ClienteIDProperty);
        set => SetValue(ClienteIDProperty, value);
    }

    public static readonly DependencyProperty VirtualDatabaseProperty =
        DependencyProperty.Register(nameof(VirtualDatabase), typeof(ValraRen.VirtualDatabase.DataModel.Database), typeof(ToolTipClienteControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnParametrosChanged));

    public ValraRen.VirtualDatabase.DataModel.Database VirtualDatabase
    {
        get => (ValraRen.VirtualDatabase.DataModel.Database)GetValue(VirtualDatabaseProperty);
        set => SetValue(VirtualDatabaseProperty, value);
    }

    public bool Carregando { set; get; } = false;

    public string Nome { set; get; } = string.Empty;

    public decimal ValorTotal { set; get; }

    public DateOnly DataPrimeiraCompra { set; get; }

    public string DescricaoDataPrimeiraCompra { set; get; } = string.Empty;

    public decimal FaturamentoMedioMensal { set; get; }

    public eTipoAtividade? TipoAtividade { set; get; }

    public string DescricaoAtividade { set; get; } = string.Empty;

    public string Representante { set; get; } = string.Empty;

    public int ClienteIDAnterior { set; get; } = 0;

    public event PropertyChangedEventHandler? PropertyChanged;

    public ToolTipClienteControl()
    {
        InitializeComponent();
    }

    private static async void OnParametrosChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not ToolTipClienteControl toolTipClienteControl) return;

        await toolTipClienteControl.AtualizaAsync();
    }

    private CancellationTokenSource? _cancellationTokenSource;
    public async Task AtualizaAsync()
    {
        // Nothing loads until both the database and a nonzero customer ID are set, and with either
        // one missing the displayed values stay as they were.
        if (VirtualDatabase == null)
            return;

        if (ClienteID == 0)
            return;

        // Cancelling the previous source makes an older run still on the worker thread stop at its
        // next ThrowIfCancellationRequested check, instead of writing more of its values over this
        // run's values.
        _cancellationTokenSource?.Cancel();
        _cancellationTokenSource = new CancellationTokenSource();
        var _cancellationToken = _cancellationTokenSource.Token;

        // Dependency properties may only be read on the thread that owns the control, so both are
        // copied to locals before the worker thread starts.
        var virtualDatabase = this.VirtualDatabase;

        this.Carregando = true;

        var clienteID   = this.ClienteID;

        _cancellationToken.ThrowIfCancellationRequested();

        try
        {
            await Task.Run(() =>
            {
                // If no customer has this ID, the lambda returns early, the earlier values stay
                // shown and Carregando is then set to false.
                var cliente = virtualDatabase.Clientes.FirstOrDefault(cliente => cliente.ID == clienteID);
                if (cliente is null)
                    return;

                _cancellationToken.ThrowIfCancellationRequested();

                var vendas = virtualDatabase.Vendas
                    .Where(venda => venda.ClienteID == clienteID)
                    .ToList();

                var vendasProduto = (from venda in vendas
                                     join vendaProduto in virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
                                     select vendaProduto)
                                    .ToList();

                _cancellationToken.ThrowIfCancellationRequested();

                this.Nome = cliente.Nome;
                this.ValorTotal = vendasProduto.Sum(x => x.Valor);
                // Min, and Max below, throw InvalidOperationException when the customer has no
                // sales, and the general catch logs it.
                this.DataPrimeiraCompra = vendas.Min(venda => venda.Emissao);
                this.DescricaoDataPrimeiraCompra = GetDescricaoDataPrimeiraCompra(this.DataPrimeiraCompra);

                _cancellationToken.ThrowIfCancellationRequested();

                // A single sale yields zero average monthly revenue, and CalculadoraKPI is not
                // called.
                if (vendas.Count == 1) this.FaturamentoMedioMensal = decimal.Zero;
                else this.FaturamentoMedioMensal = CalculadoraKPI.ValorMedioPorMes(vendasProduto, vendas);

                _cancellationToken.ThrowIfCancellationRequested();

                // Activity is evaluated at the database's selected end date, using settings and
                // the returns preference from user preferences; only the first result is used, and
                // no result gives an empty description and a null type.
                var atividadeDoCliente = AtividadeService.GetAtividadeNaData(vendas, vendasProduto, new ValraRen.Model.Elemento.Cliente(virtualDatabase), ConfiguracoesAtividade.GetFromPreferences(), virtualDatabase.DataFinalSelecionada, Preferencias.GetPreferencias().DesconsiderarDevolucoes)
                                                        .FirstOrDefault();

                this.DescricaoAtividade = atividadeDoCliente?.TipoAtividade.GetDescription() ?? "";
                this.TipoAtividade      = atividadeDoCliente?.TipoAtividade;

                // Gerar tooltip de representante.
                _cancellationToken.ThrowIfCancellationRequested();
                {
                    // The representative comes from the latest sale: among sales on the latest
                    // date, the one with the highest ID wins, so if sales 5 and 9 share that date,
                    // sale 9's representative is used.
                    DateOnly dataUltimaVenda = vendas.Max(venda => venda.Emissao);
                    int representanteID = vendas
                        .Where(venda => venda.Emissao == dataUltimaVenda)
                        .OrderBy(venda => venda.ID)
                        .Last()
                        .RepresentanteID;

                    // An ID with no matching representative gives an empty name.
                    this.Representante = virtualDatabase.Representantes.FirstOrDefault(x => x.ID == representanteID)?.Nome ?? "";
                }
                _cancellationToken.ThrowIfCancellationRequested();
            });

            this.Carregando = false;
        }
        catch (OperationCanceledException)
        {
            // A cancelled run exits quietly, and the newer run that cancelled it sets Carregando.
            return;
        }
        catch (Exception exception)
        {
            Log.Error(exception, "[Tooltip de cliente]: Erro");
        }
    }

    private string GetDescricaoDataPrimeiraCompra(DateOnly dataPrimeiraCompra)
    {
        // Counts whole days from the first purchase to today, then picks a rough unit; integer
        // division truncates, so 45 days gives "aprox. 6 semanas", 400 gives "aprox. 13 meses" and
        // 1000 gives "aprox. 2 anos".
        var diasDesdeAUltimaVenda = DateOnly.FromDateTime(DateTime.Today).DayNumber - dataPrimeiraCompra.DayNumber;

        if (diasDesdeAUltimaVenda == 1)
            return $"1 dia";
        else if (diasDesdeAUltimaVenda < 30)
            return $"{diasDesdeAUltimaVenda} dias";
        else if (diasDesdeAUltimaVenda < 90)
            return $"aprox. {diasDesdeAUltimaVenda / 7} semanas";
        else if (diasDesdeAUltimaVenda < 900)
            return $"aprox. {diasDesdeAUltimaVenda / 30} meses";
        else
            return $"aprox. {diasDesdeAUltimaVenda / 365} anos";
    }
}
