/*
 * A tooltip that shows a summary of one sale, looked up by ID in an in-memory Database. A change
 * to either PedidoID or VirtualDatabase calls AtualizaAsync through OnParametrosChanged.
 * AtualizaAsync waits until both are set and the ID is nonzero, cancels any earlier load, and runs
 * the lookups on a thread-pool task. That task fills the display properties, each of which raises
 * PropertyChanged for binding. Carregando is true while a load runs and returns to false only when
 * the load finishes without an exception.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;

namespace ValraRen.Views.Controls.ToolTip.ToolTipPedido;

// ReSharper disable once InconsistentNaming
public partial class ToolTipPedidoControl: System.Windows.Controls.ToolTip, INotifyPropertyChanged
{
   /// <summary>
   /// Registered in the static constructor; this property and VirtualDatabaseProperty both call
   /// OnParametrosChanged when they change.
   /// </summary>
   public static readonly DependencyProperty PedidoIDProperty;

   public static readonly DependencyProperty VirtualDatabaseProperty;

   /// <summary>
   /// Belongs to the most recent load; each new load cancels the previous one through it.
   /// </summary>
   private CancellationTokenSource? _cancellationTokenSource;

   private bool carregando;
   private string numeroPedido;
   private DateOnly data;
   private decimal valor;
   private string cliente;
   private string representante;
   private int quantidadeProdutos;
   private string produtos;
   private bool ehDevolucao;
   private int pedidoIDAnterior;

   public event PropertyChangedEventHandler PropertyChanged;

   public int PedidoID
   {
      get => (int)GetValue(PedidoIDProperty);
      set => SetValue(PedidoIDProperty, value);
   }

   public Database VirtualDatabase
   {
      get => (Database)GetValue(VirtualDatabaseProperty);
      set => SetValue(VirtualDatabaseProperty, value);
   }

   public bool Carregando
   {
      get => carregando;
      set
      {
         if (carregando == value)
            return;

         carregando = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(Carregando)));
      }
   }

   public string NumeroPedido
   {
      get => numeroPedido;
      set
      {
         if (string.Equals(numeroPedido, value, StringComparison.Ordinal))
            return;

         numeroPedido = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(NumeroPedido)));
      }
   }

   public DateOnly Data
   {
      get => data;
      set
      {
         if (data == value)
            return;

         data = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(Data)));
      }
   }

   public decimal ValorTotal
   {
      get => valor;
      set
      {
         if (decimal.Equals(valor, value))
            return;

         valor = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(ValorTotal)));
      }
   }

   public string Cliente
   {
      get => cliente;
      set
      {
         if (string.Equals(cliente, value, StringComparison.Ordinal))
            return;

         cliente = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(Cliente)));
      }
   }

   public string Representante
   {
      get => representante;
      set
      {
         if (string.Equals(representante, value, StringComparison.Ordinal))
            return;

         representante = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(Representante)));
      }
   }

   public int QuantidadeProdutos
   {
      get => quantidadeProdutos;
      set
      {
         if (quantidadeProdutos == value)
            return;

         quantidadeProdutos = value;

         // DescricaoProdutos is derived from the count, so it is notified along with it.
         OnPropertyChanged(new PropertyChangedEventArgs(nameof(DescricaoProdutos)));
         OnPropertyChanged(new PropertyChangedEventArgs(nameof(QuantidadeProdutos)));
      }
   }

   /// <summary>
   /// A count of 1 gives "1 produto"; 0 gives "0 produtos" and 3 gives "3 produtos".
   /// </summary>
   public string DescricaoProdutos => QuantidadeProdutos == 1 ? "1 produto" : $"{QuantidadeProdutos} produtos";

   public string Produtos
   {
      get => produtos;
      set
      {
         if (string.Equals(produtos, value, StringComparison.Ordinal))
            return;

         produtos = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(Produtos)));
      }
   }

   public bool EhDevolucao
   {
      get => ehDevolucao;
      // The setter is private, so only AtualizaAsync sets this value, from the sale's Devolucao
      // flag.
      private set
      {
         if (ehDevolucao == value)
            return;

         ehDevolucao = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(EhDevolucao)));
      }
   }

   public int PedidoIDAnterior
   {
      get => pedidoIDAnterior;
      set
      {
         if (pedidoIDAnterior == value)
            return;

         pedidoIDAnterior = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(PedidoIDAnterior)));
      }
   }

   static ToolTipPedidoControl()
   {
      // Registering here assigns both static fields before any instance can call GetValue on them.
      VirtualDatabaseProperty = DependencyProperty.Register(nameof(VirtualDatabase), typeof(Database), typeof(ToolTipPedidoControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnParametrosChanged));
      PedidoIDProperty = DependencyProperty.Register(nameof(PedidoID), typeof(int), typeof(ToolTipPedidoControl), new FrameworkPropertyMetadata(default(int), FrameworkPropertyMetadataOptions.None, OnParametrosChanged));
   }

   public ToolTipPedidoControl()
   {
      InitializeComponent();
   }

   /// <summary>
   /// Declared async void because a property-changed callback must return void. Errors inside the
   /// load are caught and logged by AtualizaAsync.
   /// </summary>
   private static async void OnParametrosChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
   {
      if (dependencyObject is not ToolTipPedidoControl control)
         return;

      await control.AtualizaAsync();
   }

   public async Task AtualizaAsync()
   {
      // Both inputs are required. If PedidoID is set first, the call returns here, and the later
      // VirtualDatabase change triggers the load.
      if (VirtualDatabase is null)
         return;

      if (PedidoID == 0)
         return;

      // Cancelling lets an older lookup stop at its next ThrowIfCancellationRequested checkpoint
      // instead of overwriting newer values.
      _cancellationTokenSource?.Cancel();
      _cancellationTokenSource = new CancellationTokenSource();
      var cancellationToken = _cancellationTokenSource.Token;

      // The dependency property values are read on the UI thread, and the worker lambda uses only
      // these local copies.
      var virtualDatabase = VirtualDatabase;
      var pedidoID = PedidoID;

      Carregando = true;

      cancellationToken.ThrowIfCancellationRequested();

      try
      {
         await Task.Run(() =>
         {
            // For an unknown ID the task returns without changes, Carregando becomes false, and
            // the earlier values stay on display.
            if (virtualDatabase.Vendas.FirstOrDefault(venda => venda.ID == pedidoID) is null)
               return;

            cancellationToken.ThrowIfCancellationRequested();

            var pedido = virtualDatabase.Vendas.First(venda => venda.ID == pedidoID);
            var produtosPedido = virtualDatabase.VendasProduto.Where(x => x.VendaID == pedidoID).ToList();

            cancellationToken.ThrowIfCancellationRequested();

            // These setters run on the worker thread, so their PropertyChanged events are raised
            // from that thread.
            NumeroPedido = pedido.Nota;
            // The total is the sum of Valor over the sale's item rows; a sale with no rows gives
            // 0.
            ValorTotal = produtosPedido.Sum(x => x.Valor);
            Data = pedido.Emissao;
            // First throws when the client or representative is missing; that error is logged
            // below, and Carregando stays true.
            Cliente = virtualDatabase.Clientes.First(x => x.ID == pedido.ClienteID).Nome;
            Representante = virtualDatabase.Representantes.First(x => x.ID == pedido.RepresentanteID).Nome;
            QuantidadeProdutos = produtosPedido.Count;
            EhDevolucao = pedido.Devolucao;

            cancellationToken.ThrowIfCancellationRequested();

            // Names appear in Produtos order, once per item row. Two rows for the same product
            // list its name twice, as in "X, X".
            Produtos = string.Join(", ", virtualDatabase.Produtos.Join(produtosPedido, produto => produto.ID, vendaProduto => vendaProduto.ProdutoID, (produto, vendaProduto) => produto.Nome));

            cancellationToken.ThrowIfCancellationRequested();
         });

         // Skipped when the load is cancelled, so Carregando stays true for the newer load that
         // replaced this one.
         Carregando = false;
      }
      catch (OperationCanceledException)
      {
      }
      catch (Exception ex)
      {
         Log.Error(ex, "[Tooltip de Pedido]: Erro");
      }
   }

   protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs) => PropertyChanged?.Invoke(this, eventArgs);
}
