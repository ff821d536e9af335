using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Media;
using LiveChartsCore;
using SkiaSharp;
using LSeries = ValraRen;
using System.Windows.Controls.Primitives;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using System.Windows.Shell;
using ValraRen.Model.Elemento;
using Cyreren.Services.Model;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Extensions;
using ValraRen.Helpers.Extensions;
using ValraRen.Services;
using ValraRen.Views.Modulos.Acompanhamento.Mes.TipoComparacao;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes
{
    public partial class ResumoMesVM : INotifyPropertyChanged
    {
        private struct cbu {
		public Periodo mes;
	}
	private struct cbv {
		public DateOnly primeiroDiaDoMes;
		public DateOnly ultimoDiaDoMes;
		public int strokeThickness;
		public LiveChartsCore.SkiaSharpView.Painting.Effects.DashEffect effect;
	}
	private sealed partial class cbx
	{
		internal void asrw()
		{
			// Distinct states that have a sale in the chosen month, reached through sale, client,
			// city and state.
			var estadosComVendasNavegacao = new List<Estado>(vendasMes
				.Join(asrk.asor._virtualDatabase.ClientesForaPeriodo, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new { venda, cliente })
				.Join(asrk.asor._virtualDatabase.CidadesForaPeriodo, a => a.cliente.CidadeID, cidade => cidade.ID, (a, cidade) => new { a, cidade })
				.Join(asrk.asor._virtualDatabase.EstadosForaPeriodo, a => a.cidade.EstadoID, estado => estado.ID, (a, estado) => estado)
				.Distinct());
			// IDs of those states that also have any sale dated strictly before the first day of the
			// month. A sale on that first day therefore does not count as earlier, so its state can
			// be reported as new.
			var estadosComVendasAnteriores = new List<int>(estadosComVendasNavegacao
				.Join(asrk.asor._virtualDatabase.CidadesForaPeriodo, estado => estado.ID, cidade => cidade.EstadoID, (estado, cidade) => new { estado, cidade })
				.Join(asrk.asor._virtualDatabase.ClientesForaPeriodo, a => a.cidade.ID, cliente => cliente.CidadeID, (a, cliente) => new { a, cliente })
				.Join(asrk.asor._virtualDatabase.VendasForaPeriodo
						.Where(x => x.Emissao < mes.Inicial)
					, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => a.a.estado.ID)
				.Distinct());
			// A state is new when it sells this month and has no sale before the month's first day.
			// The ID list is scanned once per state, which is fine for the small number of states.
			var estadosNovos = estadosComVendasNavegacao.Where(x => !estadosComVendasAnteriores.Contains(x.ID));
			asrk.asor.EstadosNovos = new List<Estado>(estadosNovos);
		}

		/// <summary>
		/// Same strict date rule as the filter in asrw.
		/// </summary>
		internal bool asrx(Venda x)
		{
			return x.Emissao < mes.Inicial;
		}

		internal void asry()
		{
			// Distinct reps that have a sale in the chosen month.
			var representantesComVendasNavegacao = new List<Representante>(vendasMes
				.Join(asrk.asor._virtualDatabase.RepresentantesForaPeriodo, venda => venda.RepresentanteID, representante => representante.ID, (venda, representante) => representante)
				.Distinct());
			// Reps with any sale strictly before the first day of the month. Here a sale on the
			// first day does not count as earlier, as in the state rule.
			var representantesComVendasAnteriores = new List<int>(asrk.asor._virtualDatabase.RepresentantesForaPeriodo
				.Join(asrk.asor._virtualDatabase.VendasForaPeriodo
						.Where(x => x.Emissao < mes.Inicial)
					, representante => representante.ID, venda => venda.RepresentanteID, (representante, venda) => representante.ID)
				.Distinct());
			// A rep is new when they sell this month and have no sale before it. With no earlier
			// sales at all, every rep selling this month is new.
			var representantesNovos = representantesComVendasNavegacao.Where(x => !representantesComVendasAnteriores.Contains(x.ID));
			asrk.asor.RepresentantesNovos = new List<Representante>(representantesNovos);
		}

		/// <summary>
		/// Same strict date rule as the filter in asry.
		/// </summary>
		internal bool asrz(Venda x)
		{
			return x.Emissao < mes.Inicial;
		}
	}
	private sealed class cby
	{
		public ValraRen.Model.Elemento.eCategoriaElemento[] naoExibirCategorias;

		public ValraRen.Views.Controls.PopupSelecao.eTipoSelecao[] naoExibir;

		public List<Venda> vendas;

		public List<VendaProduto> vendasProduto;

		public List<Venda> vendasAnteriores;

		public List<VendaProduto> vendasProdutoAnteriores;

		public ResumoMesVM assa;

		/// <summary>
		/// An element gets a card only if the user has access and neither its category nor its type
		/// is excluded.
		/// </summary>
		internal bool assb(ValraRen.Model.Elemento.IElemento x)
		{
			return x.PossuiAcesso && !naoExibirCategorias.Contains(x.CategoriaElemento) && !naoExibir.Contains(x.TipoElemento);
		}

		/// <summary>
		/// Builds one card: the total for the chosen month against the total for the comparison
		/// period, plus the rate between them.
		/// </summary>
		internal Indicador assc(ValraRen.Model.Elemento.IElemento x)
		{
			// Both totals come from the same element, so the two values are measured the same way
			// and can be compared.
			double total = x.GetTotal(vendas, vendasProduto);
			double totalAnterior = x.GetTotal(vendasAnteriores, vendasProdutoAnteriores);
			float taxa = CalculadoraKPI.Evolucao(total, totalAnterior);
			return new Indicador(x.NomePlural, x.Cor, (Brush)x.Cor.ApplyOpacity(0.2), x.Icone, x.FormatoTotal(total), taxa, x.FormatoTotal(totalAnterior), x.Descricao, x.TipoElemento, x.CategoriaElemento.GetDescription(), false, assd(x, total));
		}
	}
	private sealed class cbz
	{
		public ValraRen.Model.Elemento.IElemento elemento;

		internal bool asse(Tipo x)
		{
			return x.TipoColuna == elemento.TipoBanco;
		}
	}
    }
}
