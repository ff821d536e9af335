/*
 * Shows summary figures for one representative's customers and turns link clicks into sales-report
 * requests. Assigning Options starts a recomputation. The sales lists are read from Options, then
 * the client, city and state counts, LTV and average customer lifetime are computed inside
 * Task.Run. The results go to properties that raise PropertyChanged for the bound view. The click
 * handlers raise AbrirRelatorio grouped by city, state or client.
 */
using ValraRen.Controls.TabelaInformacoes;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Representantes.Representantes.Clientes;

public partial class ClientesControl : UserControl, INotifyPropertyChanged
{
    #region Properties

    public ControleOptions? Options
    {
        get => (ControleOptions?)GetValue(OptionsProperty);
        set => SetValue(OptionsProperty, value);
    }

    /// <summary>
    /// Registered with a null default. OnOptionsChanged reruns the calculation each time a
    /// different value is assigned.
    /// </summary>
    public static readonly DependencyProperty OptionsProperty =
        DependencyProperty.Register(nameof(Options), typeof(ControleOptions), typeof(ClientesControl),
            new FrameworkPropertyMetadata(null, OnOptionsChanged));

    public int Clientes
    {
        get => clientes;

        private set
        {
            if (clientes == value)
                return;

            clientes = value;

            // SufixoClientes is derived from this value, so it is notified too: 1 gives "cliente",
            // while 0 or 2 give "clientes".
            OnPropertyChanged(nameof(SufixoClientes));
            OnPropertyChanged(nameof(Clientes));
        }
    }

    public string SufixoClientes => Clientes == 1 ? "cliente" : "clientes";

    public List<ItemValor> Valores
    {
        get => valores;

        private set
        {
            // List equality here is by reference, so assigning a new list with the same items
            // still raises the notification.
            if (Equals(valores, value))
                return;

            valores = value;

            OnPropertyChanged(nameof(Valores));
        }
    } 

    public List<ItemValor> Valores2
    {
        get => valores2;

        private set
        {
            if (Equals(valores2, value))
                return;

            valores2 = value;

            OnPropertyChanged(nameof(Valores2));
        }
    }

    public int Cidades
    {
        get => cidades;

        private set
        {
            if (cidades == value)
                return;

            cidades = value;

            OnPropertyChanged(nameof(Cidades));
        }
    }

    public int Estados
    {
        get => estados;

        private set
        {
            if (estados == value)
                return;

            estados = value;

            OnPropertyChanged(nameof(Estados));
        }
    }

    public decimal LTV
    {
        get => ltv;

        private set
        {
            if (decimal.Equals(ltv, value))
                return;

            ltv = value;

            OnPropertyChanged(nameof(LTV));
        }
    }

    public string TempoDeVida
    {
        get => tempoDeVida;

        private set
        {
            if (string.Equals(tempoDeVida, value, StringComparison.Ordinal))
                return;

            tempoDeVida = value;

            OnPropertyChanged(nameof(TempoDeVida));
        }
    }

    public event EventHandler<AbrirRelatorioEventArgs>? AbrirRelatorio;

    public event PropertyChangedEventHandler? PropertyChanged;
    #endregion
    #region Private Fields
    private int clientes;

    private int cidades;

    private int estados;

    private decimal ltv;

    private List<ItemValor> valores = new();

    private List<ItemValor> valores2 = new();

    private string tempoDeVida = string.Empty;
    #endregion
    public ClientesControl()
    {
        InitializeComponent();
    }

    #region Event Handlers

    private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        // The static callback forwards to the instance method. The returned task is discarded, so
        // the callback returns before the figures are computed.
        _ = (dependencyObject as ClientesControl)?.OnOptionsChanged();
    }

    private async Task OnOptionsChanged()
    {
        // With no options, the previous figures stay as they are.
        if (Options is null)
            return;

        // Options is read here, before Task.Run, because a dependency property may only be read on
        // the thread that owns the control. The task works on these captured references.
        Database database = Options.Database;
        List<Venda> vendas = Options.VendasDoRepresentante;
        List<VendaProduto> vendasProdutos = Options.VendasProdutosDoRepresentante;

        await Task.Run(() =>
        {
            // Total revenue is the sum of every product-sale value, and an empty list gives 0.
            decimal faturamento = vendasProdutos.Sum(x => x.Valor);

            // Counts distinct buyers: sales with ClienteID 5, 5 and 7 give 2.
            Clientes = vendas.Select(x => x.ClienteID).Distinct().Count();

            // Inner joins keep one pair per sale whose client and city are both found, so sales
            // with an unknown client or city drop out. Repeats are kept here and removed by the
            // distinct counts below.
            List<(int CidadeID, int EstadoID)> cidades_e_estados =
            (
                from venda in vendas
                join cliente in database.TodosClientes on venda.ClienteID equals cliente.ID
                join cidade in database.TodasCidades on cliente.CidadeID equals cidade.ID
                select (cidade.ID, cidade.EstadoID)

            ).ToList();

            // Pairs (10,1), (10,1) and (11,1) give 2 cities and 1 state.
            Cidades = cidades_e_estados.Select(x => x.CidadeID).Distinct().Count();
            Estados = cidades_e_estados.Select(x => x.EstadoID).Distinct().Count();

            CalculadoraKPI.ClientesPorMes(vendas);

            // Uses the client count assigned above, so that assignment must come first.
            LTV = CalculadoraKPI.LTVValorTotalPorCliente(faturamento, Clientes);
            double tempoDeVida = CalculadoraKPI.TempoDeVidaMedioPorCliente(vendas);
            // N0 prints the day count without decimals, and the singular "dia" is used only when
            // the value is exactly 1.
            TempoDeVida = tempoDeVida == 1 ? $"{tempoDeVida:N0} dia" : $"{tempoDeVida:N0} dias";
        });
    }
    #endregion
    private static ImageSource GetIcone(string nome) => (ImageSource)Application.Current.TryFindResource(nome);

    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }

    #region Event Handlers

    private void Cidades_Click(object sender, RoutedEventArgs e)
    {
        // Each of the three click handlers opens the sales report and differs only in the grouping
        // passed to its configuration: city here, then state, then client.
        ConfiguracoesRelatorioVendas relatorio = new(eTipoSelecao.Cidade);

        AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.RelatorioVendas, relatorio));
    }

    private void Estados_Click(object sender, RoutedEventArgs e)
    {
        ConfiguracoesRelatorioVendas relatorio = new(eTipoSelecao.Estado);

        AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.RelatorioVendas, relatorio));
    }

    private void Clientes_Click(object sender, RoutedEventArgs e)
    {
        ConfiguracoesRelatorioVendas relatorio = new(eTipoSelecao.Cliente);

        AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.RelatorioVendas, relatorio));
    }
    #endregion
}
