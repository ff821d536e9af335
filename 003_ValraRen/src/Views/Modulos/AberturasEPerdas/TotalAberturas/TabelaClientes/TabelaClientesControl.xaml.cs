/*
 * Code-behind for a customer table that is rebuilt whenever the Parametros dependency property is
 * set. OnParametrosChanged calls Atualiza, which sets PossuiClientes, recreates the column headers
 * through IniciaColunas, and fills Lista. Lista holds one row per selected customer, built from
 * the sales and sale lines in the virtual database. GetFidelizacao classifies each row from its
 * first and last purchase dates compared with today.
 */
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using static ValraRen.Storages.SessionSettings;

namespace Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaClientes;

public partial class TabelaClientesControl : UserControl, INotifyPropertyChanged {

	/// <summary>
	/// Registered with a change callback, so every new Parametros value rebuilds the table; the
	/// default is null, which Atualiza treats as having no customers.
	/// </summary>
	public static readonly DependencyProperty ParametrosProperty = DependencyProperty.Register(
		nameof(Parametros),
		typeof(TabelaClientesParams),
		typeof(TabelaClientesControl),
		new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnParametrosChanged));
	public TabelaClientesParams? Parametros {
		get => (TabelaClientesParams?)GetValue(ParametrosProperty);
		set => SetValue(ParametrosProperty, value);
	}
	private static void OnParametrosChanged(
		DependencyObject dependencyObject,
		DependencyPropertyChangedEventArgs e) {
		(dependencyObject as TabelaClientesControl)?.Atualiza();
	}

	public event PropertyChangedEventHandler? PropertyChanged;

	/// <summary>
	/// Starts true and is set false only when Parametros is null or no IDs are selected.
	/// </summary>
	public bool PossuiClientes { get; private set; } = true;
	public List<ListaItem> Lista { get; private set; } = null!;
	public ColunaTotal ColunaCliente { get; private set; } = null!;
	public ColunaTotal ColunaAbertura { get; private set; } = null!;
	public ColunaTotal ColunaTempoDeVida { get; private set; } = null!;
	public ColunaTotal ColunaFidelizacao { get; private set; } = null!;
	public ColunaTotal ColunaValor { get; private set; } = null!;
	/// <summary>
	/// Read once when the control is constructed; it is true when no user is in the session.
	/// </summary>
	public bool PermiteValor { get; private init; } = Usuario is null || Usuario.PermiteVisualizarValor;

	public TabelaClientesControl() {
		InitializeComponent();
	}

	private void Atualiza() {
		// On this early return, Lista and the columns keep whatever values they had before, which
		// are null when no rebuild has run yet.
		if (Parametros is null || Parametros.ClientesSelecionadosIDs.Length == 0) {
			PossuiClientes = false;
			return;
		}
		PossuiClientes = true;
		IniciaColunas();

		var mesesInativo = Parametros.MesesFidelizacao;
		// The inner joins keep only customers with at least one sale and one sale line, so a
		// selected customer with no purchases gets no row. Rows are grouped by customer, and the
		// earliest and latest Emissao become the first and last purchase. ValorTotal sums the
		// Valor of every sale line.
		Lista = Parametros.VirtualDatabase.TodosClientes
			.Join(Parametros.ClientesSelecionadosIDs, cliente => cliente.ID, clienteID => clienteID, (cliente, clienteID) => new { cliente, clienteID })
			.Join(Parametros.VirtualDatabase.VendasForaPeriodo, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a.cliente, a.clienteID, venda })
			.Join(Parametros.VirtualDatabase.VendasProdutoForaPeriodo, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a.cliente, a.venda, vendaProduto })
			.Select(a => new { a.cliente, data = new { a.vendaProduto, a.venda } })
			.GroupBy(a => a.cliente, a => a.data)
			.Select(g => new { g, primeiraCompra = g.Min(x => x.venda.Emissao) })
			.Select(a => new { a, ultimaCompra = a.g.Max(x => x.venda.Emissao) })
			.Select(a => new ListaItem {
				Cliente = a.a.g.Key,
				DataAbertura = a.a.primeiraCompra,
				Fidelizacao = GetFidelizacao(a.a.primeiraCompra, a.ultimaCompra, mesesInativo),
				TempoDeVida = a.a.primeiraCompra.DiasAte(a.ultimaCompra),
				ValorTotal = a.a.g.Sum(x => x.vendaProduto.Valor)
			})
			.OrderBy(x => x.DataAbertura)
			.ToList();
	}
	/// <summary>
	/// Requires a non-null Parametros, which Atualiza guarantees, because the loyalty tooltips
	/// embed MesesFidelizacao.
	/// </summary>
	private void IniciaColunas() {
		ColunaCliente = new("Cliente", string.Empty);
		ColunaAbertura = new("Data de abertura", "", eEstiloTotalColuna.Numerico, eCorDestaque.KPI,
			"Data da primeira compra deste cliente");
		ColunaTempoDeVida = new("Tempo de vida (em dias)", "", eEstiloTotalColuna.Numerico, eCorDestaque.KPI,
			"Duração em dias entre a primeira e última compra deste cliente.",
			"Quanto maior o tempo de vida, mais fidelizado foi o cliente.");
		ColunaFidelizacao = new("Fidelização", "", eEstiloTotalColuna.Texto, eCorDestaque.KPI,
			$"Clientes fidelizados são aqueles que compraram por mais de {Parametros!.MesesFidelizacao} meses.",
			$"Caso não tenham passado {Parametros.MesesFidelizacao} meses desde a primeira compra do cliente, ele será classificado como 'Recente'.");
		ColunaValor = new("Valor total em compras", "", eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
	}

	/// <summary>
	/// With 6 months, first purchase at month 0 and last at month 4, the limit is month 6. If today
	/// is month 8, the last purchase plus 6 months is month 10, which is after today, so the result
	/// is Novo. From month 10 on, the result is NaoFidelizado.
	/// </summary>
	private Fidelizacao GetFidelizacao(
		DateOnly primeiraVenda,
		DateOnly ultimaVenda,
		int mesesParaSeTornarInativo) {
		var limiteParaSeTornarInativo = primeiraVenda.AddMonths(mesesParaSeTornarInativo);
		if (limiteParaSeTornarInativo > DateTime.Today.ToDateOnly())
			return Fidelizacao.Novo;
		// A customer who bought again on or after the end of the window is Fidelizado.
		if (limiteParaSeTornarInativo <= ultimaVenda)
			return Fidelizacao.Fidelizado;
		var limiteAposUltimaVendaParaSeTornarInativo = ultimaVenda.AddMonths(mesesParaSeTornarInativo);
		if (limiteAposUltimaVendaParaSeTornarInativo > DateTime.Today.ToDateOnly())
			return Fidelizacao.Novo;
		return Fidelizacao.NaoFidelizado;
	}
}
