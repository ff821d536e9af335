/*
 * Shows the details of one sales order in a WPF control whose public properties are filled for
 * data binding; the PropertyChanged weaver attribute adds the change notifications. Setting
 * DetalhesPedidoParams runs a load that reads the order, its lines, client and representative from
 * the in-memory Database. It then builds two lists of ItemValor from element definitions and a
 * product list joined with its classification tables. Three click handlers copy the database
 * filters, replace one filter type, and raise AdicionarAba with a new PaginaView. A width check
 * keeps TelaGrande current on load and on resize.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using PropertyChanged;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;
using Representante = ValraRen.VirtualDatabase.DataModel.Representante;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Representantes.Representantes;
using ValraRen.Views.Pagina;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using System.Windows.Controls.Primitives;
using Views.Modulos.Clientes.Clientes;

namespace ValraRen.Views.Modulos.Vendas.Pedidos.DetalhesPedido;

[AddINotifyPropertyChangedInterface]
public partial class DetalhesPedidoView
{
    /// <summary>
    /// Registered with the OnOptionsChanged callback, so assigning a new value starts loading that
    /// order.
    /// </summary>
    public static readonly DependencyProperty DetalhesPedidoParamsProperty = DependencyProperty.Register(
        nameof(DetalhesPedidoParams), typeof(DetalhesPedidoParams), typeof(DetalhesPedidoView), new FrameworkPropertyMetadata(default(DetalhesPedidoParams), FrameworkPropertyMetadataOptions.None, OnOptionsChanged));

    /// <summary>
    /// Raised by the three click handlers; when nothing has subscribed they return before building
    /// any page.
    /// </summary>
    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

    public DetalhesPedidoView()
    {
        InitializeComponent();
    }

    public DetalhesPedidoParams DetalhesPedidoParams
    {
        get => (DetalhesPedidoParams)GetValue(DetalhesPedidoParamsProperty);
        set => SetValue(DetalhesPedidoParamsProperty, value);
    }

    public string NumeroPedido { get; private set; } = string.Empty;
    public decimal Valor { get; private set; }
    public double Quantidade { get; private set; }
    public DateOnly Data { get; private set; }
    public string ClienteNome { get; private set; } = string.Empty;
    public int RepresentanteID { get; private set; }
    public string RepresentanteNome { get; private set; } = string.Empty;

    public List<ItemValor> DadosPedido { get; private set; } = new();
    public List<ItemValor> ValoresPedido { get; private set; } = new();

    public List<ItemProduto> Produtos { get; private set; } = new();

    /// <summary>
    /// Builds the header text from the product count, singular for one and plural otherwise; for
    /// example 3 gives "3 produtos" and 0 gives "0 produtos".
    /// </summary>
    public string? CabecalhoProdutos
    {
        get
        {
            if (Produtos != null)
                return Produtos.Count == 1 ? "1 produto" : $"{Produtos.Count} produtos";

            return "";
        }
    }

    public bool TelaGrande { get; private set; }

    /// <summary>
    /// Static callback that forwards to the instance overload only when the changed object is a
    /// DetalhesPedidoView.
    /// </summary>
    private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as DetalhesPedidoView)?.OnOptionsChanged();
    }

    private async Task OnOptionsChanged()
    {
        // Clearing the property returns here without resetting anything, so the last loaded order
        // stays on screen.
        if (DetalhesPedidoParams == null)
            return;

        await CarregaPedidoAsync(DetalhesPedidoParams.PedidoID, DetalhesPedidoParams.Database);
    }

    private async Task CarregaPedidoAsync(int pedidoID, Database database)
    {
        // When no order has this ID the method returns early, leaving every property at its
        // previous value.
        Venda? pedido = database.Vendas.FirstOrDefault(p => p.ID == pedidoID);
        if (pedido == null)
            return;

        List<VendaProduto> pedidoItens = database.VendasProduto.Where(x => x.VendaID == pedidoID).ToList();

        // The client and, below, the representative are read with First, which throws
        // InvalidOperationException if no record matches.
        Cliente cliente = database.Clientes.First(x => x.ID == pedido.ClienteID);

        NumeroPedido = pedido.Nota;
        Data = pedido.Emissao;
        // Totals come from the order lines, not from the order record; lines worth 10 and 15.5
        // give 25.5, and an order with no lines gives 0.
        Valor = pedidoItens.Sum(x => x.Valor);
        Quantidade = pedidoItens.Sum(x => x.Quantidade);

        ClienteNome = cliente.Nome;

        Representante representante = database.Representantes.First(x => x.ID == pedido.RepresentanteID);

        RepresentanteID = representante.ID;
        RepresentanteNome = representante.Nome;

        // These selection types are left out of DadosPedido; the order number, client and
        // representative are exposed through their own properties instead.
        List<eTipoSelecao> tiposNaoExibidos = new List<eTipoSelecao>
        {
            eTipoSelecao.Pedido,
            eTipoSelecao.Cliente,
            eTipoSelecao.Representante
        };

        // Keeps accessible elements in the order or order-characteristic categories, sorts them by
        // GetOrder, and computes each total over a one-order list. The index i marks the first
        // item, but it is taken before blank values are filtered out, so if that first item is
        // dropped no remaining item is marked.
        DadosPedido = ElementoFactory.GetElementos(database)
            .Where(e => e.PossuiAcesso && !tiposNaoExibidos.Contains(e.TipoElemento) &&
                        e.CategoriaElemento is eCategoriaElemento.Pedido or eCategoriaElemento.CaracteristicaDePedido)
            .OrderBy(elemento => elemento.TipoElemento.GetOrder())
            .Select((elemento, i) =>
            {
                List<Venda> pedidos = new List<Venda> {pedido};
                double valor = elemento.GetTotal(pedidos, pedidoItens);
                // Decimal elements use the DinheiroPositivo brush looked up from this control;
                // other types use the application-wide Texto brush.
                return new ItemValor(elemento.NomeSingular, FormataElemento(elemento, valor, database, pedidos, pedidoItens), valor, elemento.Type == typeof(decimal) ? (SolidColorBrush) FindResource("DinheiroPositivo") : (SolidColorBrush) Application.Current.FindResource("Texto"), elemento.Icone, i == 0, elemento.TipoElemento.GetOrder());
            })
            .Where(x => !string.IsNullOrWhiteSpace(x.ValorFormatado)).ToList();

        // The pattern "is A or B or C" binds tighter than &&, so access is required for all three
        // categories: Valor, Quantidade and KPIVendas.
        ValoresPedido = ElementoFactory.GetElementos(database)
            .Where(e => e.PossuiAcesso && e.CategoriaElemento is eCategoriaElemento.Valor or eCategoriaElemento.Quantidade or eCategoriaElemento.KPIVendas)
            .OrderBy(elemento => elemento.TipoElemento.GetOrder())
            .Select((elemento, i) =>
            {
                List<Venda> pedidos = new List<Venda> {pedido};
                double valor = elemento.GetTotal(pedidos, pedidoItens);
                // For decimal elements the brush follows the sign of the total: -5 gets
                // DinheiroNegativo, while 0 or more gets DinheiroPositivo.
                return new ItemValor(elemento.NomePlural, elemento.FormatoTotal(valor), valor, elemento.Type == typeof(decimal) ? (valor >= 0 ? (SolidColorBrush) FindResource("DinheiroPositivo") : (SolidColorBrush) FindResource("DinheiroNegativo")) : (SolidColorBrush) Application.Current.FindResource("Texto"), elemento.Icone, i == 0, elemento.TipoElemento.GetOrder());
            })
            .Where(x => !string.IsNullOrWhiteSpace(x.ValorFormatado)).ToList();

        // Each Join is an inner join that wraps the previous result in a field named a, which
        // explains the long a.a chains. An order line is dropped unless its product, brand, line,
        // group, subgroup and all five field records exist. The result is sorted by line value,
        // highest first.
        Produtos = database.Produtos
            .Join(pedidoItens, p => p.ID, vp => vp.ProdutoID, (produto, vendaProduto) => new {produto, vendaProduto})
            .Join(database.Marcas, a => a.produto.MarcaID, m => m.ID, (a, marca) => new {a, marca})
            .Join(database.Linhas, a => a.a.produto.LinhaID, l => l.ID, (a, linha) => new {a, linha})
            .Join(database.Grupos, a => a.a.a.produto.GrupoID, g => g.ID, (a, grupo) => new {a, grupo})
            .Join(database.Subgrupos, a => a.a.a.a.produto.SubgrupoID, sg => sg.ID, (a, subgrupo) => new {a, subgrupo})
            .Join(database.ProdutosCampos1, a => a.a.a.a.a.produto.Campo1ID, c1 => c1.ID, (a, campo1) => new {a, campo1})
            .Join(database.ProdutosCampos2, a => a.a.a.a.a.a.produto.Campo2ID, c2 => c2.ID, (a, campo2) => new {a, campo2})
            .Join(database.ProdutosCampos3, a => a.a.a.a.a.a.a.produto.Campo3ID, c3 => c3.ID, (a, campo3) => new {a, campo3})
            .Join(database.ProdutosCampos4, a => a.a.a.a.a.a.a.a.produto.Campo4ID, c4 => c4.ID, (a, campo4) => new {a, campo4})
            .Join(database.ProdutosCampos5, a => a.a.a.a.a.a.a.a.a.produto.Campo5ID, c5 => c5.ID, (a, campo5) => new ItemProduto()
            {
                NomeProduto = a.a.a.a.a.a.a.a.a.produto.Nome,
                Observacoes = GetPatternMarcaLinha(
                    a.a.a.a.a.a.a.a.marca.Nome,
                    a.a.a.a.a.a.a.linha.Nome,
                    a.a.a.a.a.a.grupo.Nome,
                    a.a.a.a.a.subgrupo.Nome,
                    a.a.a.a.campo1.Nome,
                    a.a.a.campo2.Nome,
                    a.a.campo3.Nome,
                    a.campo4.Nome,
                    campo5.Nome),
                Quantidade = a.a.a.a.a.a.a.a.a.vendaProduto.Quantidade,
                Valor = a.a.a.a.a.a.a.a.a.vendaProduto.Valor
            })
            .OrderByDescending(x => x.Valor)
            .ToList();
    }

    /// <summary>
    /// When the element maps to an entity type and its total is exactly 1, the name of that single
    /// entity is shown instead of the number. Any other total is formatted through FormatoTotal.
    /// First throws if the entity list turns out to be empty.
    /// </summary>
    private static string FormataElemento(IElemento elemento, double valor, Database database, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        if (!elemento.TipoBanco.HasValue || valor != 1)
            return elemento.FormatoTotal(valor);

        return EntidadeFactory.GetNovaInstanciaDeEntidade(elemento.TipoBanco.Value).Lista(database, vendasProdutos, vendas).First().Nome;
    }

    private static string GetPatternMarcaLinha(string marca, string linha, string grupo, string subgrupo, string campo1, string campo2, string campo3, string campo4, string campo5)
    {
        // Each value is trimmed, and empty strings and "ND" are removed; for example "Marca A ",
        // "ND", "" and "Linha X" become "Marca A • Linha X".
        IEnumerable<string> items = new List<string> {marca, linha, grupo, subgrupo, campo1, campo2, campo3, campo4, campo5}.Select(x => x.Trim()).Where(x => !string.IsNullOrEmpty(x)).Where(x => x != "ND");

        return string.Join(" • ", items);
    }

    private void ClienteButton_Click(object sender, RoutedEventArgs e)
    {
        if (DetalhesPedidoParams == null)
            return;

        if (AdicionarAba == null)
            return;

        // Keeps every active filter except client filters, then adds one for this order's client,
        // so the new tab is limited to that client.
        var filtros = DetalhesPedidoParams.Database.Filtros.Where(x => x.Tipo != eTipo.Cliente).ToList();

        // The client ID is read again from the sales table; this relies on the order still
        // existing, since First throws otherwise.
        var clienteID = DetalhesPedidoParams.Database.Vendas.First(x => x.ID == DetalhesPedidoParams.PedidoID).ClienteID;

        filtros.Add(new Filtro(eTipo.Cliente, clienteID, ClienteNome));

        ConfiguracoesRepresentantesView configuracoesRelatorio = new ConfiguracoesRepresentantesView(clienteID);

        var paginaView = new PaginaView(eModulo.Clientes, configuracoesRelatorio, filtros, DetalhesPedidoParams.Database.PeriodoSelecionado);

        AdicionarAba(this, new AdicionarAbaEventArgs(paginaView));
    }

    private void Produtos_Click(object sender, RoutedEventArgs e)
    {
        if (DetalhesPedidoParams == null)
            return;

        if (AdicionarAba == null)
            return;

        // Replaces any order filter with this order, so the sales report opened below, grouped by
        // product, covers only this order's products.
        var filtros = DetalhesPedidoParams.Database.Filtros.Where(x => x.Tipo != eTipo.Pedido).ToList();

        filtros.Add(new Filtro(eTipo.Pedido, DetalhesPedidoParams.PedidoID, NumeroPedido));

        var vendasConfiguracoes = new ConfiguracoesRelatorioVendas(eTipoSelecao.Produto);

        var configuracoesPaginaView = new PaginaView(eModulo.RelatorioVendas, vendasConfiguracoes, filtros, DetalhesPedidoParams.Database.PeriodoSelecionado);

        AdicionarAba(this, new AdicionarAbaEventArgs(configuracoesPaginaView));
    }

    private void RepresentanteButton_Click(object sender, RoutedEventArgs e)
    {
        if (DetalhesPedidoParams == null)
            return;

        if (AdicionarAba == null)
            return;

        // Replaces any representative filter with the representative loaded for this order before
        // opening the representatives module.
        var filtros = DetalhesPedidoParams.Database.Filtros.Where(x => x.Tipo != eTipo.Representante).ToList();

        filtros.Add(new Filtro(eTipo.Representante, RepresentanteID, RepresentanteNome));

        var configuracoesRepresentanteView = new ConfiguracoesRepresentantesView(RepresentanteID);

        var configuracoesPaginaView = new PaginaView(eModulo.Representantes, configuracoesRepresentanteView, filtros, DetalhesPedidoParams.Database.PeriodoSelecionado);

        AdicionarAba(this, new AdicionarAbaEventArgs(configuracoesPaginaView));
    }

    private void AtualizaTelaGrande()
    {
        // The threshold is 800 device-independent units: a width of 800 sets it to true, and 799.5
        // sets it to false.
        TelaGrande = ActualWidth >= 800;
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        // Computed at load because ActualWidth is not set before layout.
        AtualizaTelaGrande();
    }

    private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
    {
        // Recomputed on every resize so the layout switches as the width crosses 800.
        AtualizaTelaGrande();
    }
}
