/*
 * Presents a date-range picker that hands every date change to the inner panel ControlePainelDatas
 * and copies the panel's reported selection into its own dependency properties. Navigation
 * buttons, the calendar button, the quick-filter button and the public selection methods all act
 * on the panel or the popup state; none of them write the selected dates directly. The dates come
 * back only through PainelDatas_DataSelecionadaAlterada. That handler stores the range, works out
 * the display flags, updates previous/next visibility against PeriodoPermitido and then re-raises
 * the event. A quick-filter period kept in a private field drives both halves of the quick-filter
 * split button.
 */
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.CalendarMenu3
{
	/// <summary>
	/// Lógica interna para CalendarMenu3Control.xaml
	/// </summary>
	public partial class CalendarMenu3Control : UserControl, INotifyPropertyChanged
	{
		#region DependencyProperty: RadioGroupName

		/// <summary>
		/// The setter is private and the value is written only in UserControl_Loaded, where each
		/// load assigns a new GUID string, so separate instances never share a group name.
		/// </summary>
		public static readonly DependencyProperty RadioGroupNameProperty = DependencyProperty.Register(
			nameof(RadioGroupName),
			typeof(string),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(string)));

		public string RadioGroupName
		{
			get { return (string)GetValue(RadioGroupNameProperty); }
			private set { SetValue(RadioGroupNameProperty, value); }
		}

		#endregion

		#region DependencyProperty: PeriodoPermitido

		/// <summary>
		/// Null by default. A change runs OnPeriodoPermitidoAlterado, which recomputes the
		/// previous/next button visibility against the current selection.
		/// </summary>
		public static readonly DependencyProperty PeriodoPermitidoProperty = DependencyProperty.Register(
			nameof(PeriodoPermitido),
			typeof(Periodo),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(Periodo), OnPeriodoPermitidoAlterado));

		public required Periodo PeriodoPermitido
		{
			get { return (Periodo)GetValue(PeriodoPermitidoProperty); }
			set { SetValue(PeriodoPermitidoProperty, value); }
		}

		/// <summary>
		/// The type check only fails if another class reuses this callback. It returns quietly
		/// instead of throwing.
		/// </summary>
		private static void OnPeriodoPermitidoAlterado(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
		{
			if (dependencyObject is not CalendarMenu3Control controle)
			{
				return;
			}

			controle.AtualizaBotoesNavegacao();
		}

		#endregion

		#region DependencyProperty: DataInicialSelecionada

		/// <summary>
		/// Written only by the panel event handler, so it holds default(DateOnly) until the panel
		/// first reports a selection.
		/// </summary>
		public static readonly DependencyProperty DataInicialSelecionadaProperty = DependencyProperty.Register(
			nameof(DataInicialSelecionada),
			typeof(DateOnly),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(DateOnly)));

		public DateOnly DataInicialSelecionada
		{
			get { return (DateOnly)GetValue(DataInicialSelecionadaProperty); }
			private set { SetValue(DataInicialSelecionadaProperty, value); }
		}

		#endregion

		#region DependencyProperty: DataFinalSelecionada

		/// <summary>
		/// Paired with DataInicialSelecionada and assigned right after it in the same handler.
		/// </summary>
		public static readonly DependencyProperty DataFinalSelecionadaProperty = DependencyProperty.Register(
			nameof(DataFinalSelecionada),
			typeof(DateOnly),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(DateOnly)));

		public DateOnly DataFinalSelecionada
		{
			get { return (DateOnly)GetValue(DataFinalSelecionadaProperty); }
			private set { SetValue(DataFinalSelecionadaProperty, value); }
		}

		#endregion

		#region DependencyProperty: ExibirDataCompleta

		/// <summary>
		/// Defaults to true. It is read only when a selection arrives, so changing it does not
		/// update ExibeDataSecundaria or ExibeDataComDestaque until the next selection.
		/// </summary>
		public static readonly DependencyProperty ExibirDataCompletaProperty = DependencyProperty.Register(
			nameof(ExibirDataCompleta),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(true));

		public bool ExibirDataCompleta
		{
			get { return (bool)GetValue(ExibirDataCompletaProperty); }
			set { SetValue(ExibirDataCompletaProperty, value); }
		}

		#endregion

		#region DependencyProperty: IconeCalendarioVisivel

		public static readonly DependencyProperty IconeCalendarioVisivelProperty = DependencyProperty.Register(
			nameof(IconeCalendarioVisivel),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(true));

		public bool IconeCalendarioVisivel
		{
			get { return (bool)GetValue(IconeCalendarioVisivelProperty); }
			set { SetValue(IconeCalendarioVisivelProperty, value); }
		}

		#endregion

		#region DependencyProperty: Titulo

		/// <summary>
		/// Defaults to an empty string rather than null, unlike the other string properties here.
		/// </summary>
		public static readonly DependencyProperty TituloProperty = DependencyProperty.Register(
			nameof(Titulo),
			typeof(string),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(string.Empty));

		public string Titulo
		{
			get { return (string)GetValue(TituloProperty); }
			set { SetValue(TituloProperty, value); }
		}

		#endregion

		#region DependencyProperty: NomePeriodo

		public static readonly DependencyProperty NomePeriodoProperty = DependencyProperty.Register(
			nameof(NomePeriodo),
			typeof(string),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(string)));

		public string NomePeriodo
		{
			get { return (string)GetValue(NomePeriodoProperty); }
			set { SetValue(NomePeriodoProperty, value); }
		}

		#endregion

		#region DependencyProperty: DataFormatada

		public static readonly DependencyProperty DataFormatadaProperty = DependencyProperty.Register(
			nameof(DataFormatada),
			typeof(string),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(string)));

		public string DataFormatada
		{
			get { return (string)GetValue(DataFormatadaProperty); }
			set { SetValue(DataFormatadaProperty, value); }
		}

		#endregion

		#region DependencyProperty: BotaoFiltroRapidoVisivel

		/// <summary>
		/// Set to true by ExibirFiltroRapido and to false by EsconderFiltroRapido.
		/// </summary>
		public static readonly DependencyProperty BotaoFiltroRapidoVisivelProperty = DependencyProperty.Register(
			nameof(BotaoFiltroRapidoVisivel),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(bool)));

		public bool BotaoFiltroRapidoVisivel
		{
			get { return (bool)GetValue(BotaoFiltroRapidoVisivelProperty); }
			set { SetValue(BotaoFiltroRapidoVisivelProperty, value); }
		}

		#endregion

		#region DependencyProperty: BotaoFiltroRapidoTexto

		public static readonly DependencyProperty BotaoFiltroRapidoTextoProperty = DependencyProperty.Register(
			nameof(BotaoFiltroRapidoTexto),
			typeof(string),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(string)));

		public string BotaoFiltroRapidoTexto
		{
			get { return (string)GetValue(BotaoFiltroRapidoTextoProperty); }
			set { SetValue(BotaoFiltroRapidoTextoProperty, value); }
		}

		#endregion

		#region DependencyProperty: PopupAberto

		/// <summary>
		/// Set to true by the calendar button and back to false after any selection that is not a
		/// custom period.
		/// </summary>
		public static readonly DependencyProperty PopupAbertoProperty = DependencyProperty.Register(
			nameof(PopupAberto),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(bool)));

		public bool PopupAberto
		{
			get { return (bool)GetValue(PopupAbertoProperty); }
			set { SetValue(PopupAbertoProperty, value); }
		}

		#endregion

		#region DependencyProperty: EhPeriodoCompleto

		/// <summary>
		/// True only when the selected range equals PeriodoPermitido exactly at both ends.
		/// </summary>
		public static readonly DependencyProperty EhPeriodoCompletoProperty = DependencyProperty.Register(
			nameof(EhPeriodoCompleto),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(bool)));

		public bool EhPeriodoCompleto
		{
			get { return (bool)GetValue(EhPeriodoCompletoProperty); }
			set { SetValue(EhPeriodoCompletoProperty, value); }
		}

		#endregion

		#region DependencyProperty: EhPeriodoCustomizado

		public static readonly DependencyProperty EhPeriodoCustomizadoProperty = DependencyProperty.Register(
			nameof(EhPeriodoCustomizado),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(bool)));

		public bool EhPeriodoCustomizado
		{
			get { return (bool)GetValue(EhPeriodoCustomizadoProperty); }
			set { SetValue(EhPeriodoCustomizadoProperty, value); }
		}

		#endregion

		#region DependencyProperty: ExibeDataSecundaria

		public static readonly DependencyProperty ExibeDataSecundariaProperty = DependencyProperty.Register(
			nameof(ExibeDataSecundaria),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(bool)));

		public bool ExibeDataSecundaria
		{
			get { return (bool)GetValue(ExibeDataSecundariaProperty); }
			set { SetValue(ExibeDataSecundariaProperty, value); }
		}

		#endregion

		#region DependencyProperty: ExibeDataComDestaque

		public static readonly DependencyProperty ExibeDataComDestaqueProperty = DependencyProperty.Register(
			nameof(ExibeDataComDestaque),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(bool)));

		public bool ExibeDataComDestaque
		{
			get { return (bool)GetValue(ExibeDataComDestaqueProperty); }
			set { SetValue(ExibeDataComDestaqueProperty, value); }
		}

		#endregion

		#region DependencyProperty: DataAnteriorVisivel

		/// <summary>
		/// Derived in AtualizaBotoesNavegacao, together with ProximaDataVisivel.
		/// </summary>
		public static readonly DependencyProperty DataAnteriorVisivelProperty = DependencyProperty.Register(
			nameof(DataAnteriorVisivel),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(bool)));

		public bool DataAnteriorVisivel
		{
			get { return (bool)GetValue(DataAnteriorVisivelProperty); }
			set { SetValue(DataAnteriorVisivelProperty, value); }
		}

		#endregion

		#region DependencyProperty: ProximaDataVisivel

		public static readonly DependencyProperty ProximaDataVisivelProperty = DependencyProperty.Register(
			nameof(ProximaDataVisivel),
			typeof(bool),
			typeof(CalendarMenu3Control),
			new PropertyMetadata(default(bool)));

		public bool ProximaDataVisivel
		{
			get { return (bool)GetValue(ProximaDataVisivelProperty); }
			set { SetValue(ProximaDataVisivelProperty, value); }
		}

		#endregion

		/// <summary>
		/// Raised only after every property of this control has been updated for the new range. It
		/// passes on the panel's sender and arguments unchanged.
		/// </summary>
		public event EventHandler<DataAlteradaEventArgs>? DataSelecionadaAlterada;

		/// <summary>
		/// Carries the stored quick-filter range, not the current selection.
		/// </summary>
		public event EventHandler<FiltrosNovaAbaEventArgs>? NovaAbaRequisitada;

		public event PropertyChangedEventHandler? PropertyChanged;

		/// <summary>
		/// Null until ExibirFiltroRapido runs, and nothing here clears it afterwards.
		/// </summary>
		private Periodo? _periodoFiltroRapido;

		public CalendarMenu3Control()
		{
			InitializeComponent();
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			// Loaded can fire more than once, and each time it replaces the group name with a
			// fresh GUID.
			RadioGroupName = Guid.NewGuid().ToString();
		}

		/// <summary>
		/// Previous is shown only when the selection starts after the allowed start, and next only
		/// when it ends before the allowed end. For example, if the allowed period is day 1 to day
		/// 31 and the selection is day 1 to day 7, previous is hidden and next is shown.
		/// </summary>
		private void AtualizaBotoesNavegacao()
		{
			// While no allowed period is set, both flags keep their earlier values.
			if (PeriodoPermitido is null)
			{
				return;
			}

			DataAnteriorVisivel = DataInicialSelecionada > PeriodoPermitido.Inicial;
			ProximaDataVisivel = DataFinalSelecionada < PeriodoPermitido.Final;
		}

		private void BotaoCalendario_Click(object sender, RoutedEventArgs e)
		{
			PopupAberto = true;
		}

		public void EsconderFiltroRapido()
		{
			BotaoFiltroRapidoVisivel = false;
		}

		/// <summary>
		/// The text and the period are stored before the button becomes visible, so a click on it
		/// always finds a period.
		/// </summary>
		internal void ExibirFiltroRapido(string texto, Periodo periodo)
		{
			BotaoFiltroRapidoTexto = texto;
			_periodoFiltroRapido = periodo;
			BotaoFiltroRapidoVisivel = true;
		}

		/// <summary>
		/// Only delegates. This control's properties change only once the panel raises its
		/// selection event.
		/// </summary>
		public void SelecionaTodoOPeriodo()
		{
			ControlePainelDatas.SelecionaTodoOPeriodo();
		}

		public void SelecionaData(DateOnly inicial, DateOnly final)
		{
			ControlePainelDatas.SetData(inicial, final);
		}

		/// <summary>
		/// If SetData raises the selection event synchronously, the handler writes NomePeriodo from
		/// the event first, and this line then replaces it with the name given here.
		/// </summary>
		public void SelecionaData(DateOnly inicial, DateOnly final, string nomePeriodo)
		{
			ControlePainelDatas.SetData(inicial, final);
			NomePeriodo = nomePeriodo;
		}

		private void BotaoFiltroRapido_Click(object sender, EventArgs e)
		{
			// Assumes ExibirFiltroRapido has already stored a period. The button is made visible
			// only there.
			ControlePainelDatas.SetData(_periodoFiltroRapido!.Inicial, _periodoFiltroRapido.Final);
		}

		private void SplitButtonControl_ClickSecondButton(object sender, EventArgs e)
		{
			// Unlike the main button, the second button checks for a missing period and then does
			// nothing.
			if (_periodoFiltroRapido is null)
			{
				return;
			}

			// The sender passed on is the split button, not this control.
			NovaAbaRequisitada?.Invoke(sender, new FiltrosNovaAbaEventArgs(_periodoFiltroRapido.Inicial, _periodoFiltroRapido.Final));
		}

		private void PainelDatas_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
		{
			NomePeriodo = e.NomePeriodo;
			DataInicialSelecionada = e.DataInicial;
			DataFinalSelecionada = e.DataFinal;
			DataFormatada = DateTimeHelpers.GetRangeString(e.DataInicial, e.DataFinal);
			EhPeriodoCustomizado = e.PeriodoCustomizado;
			// This uses the values just assigned. For example, if the allowed period is day 1 to
			// day 31, selecting exactly day 1 to day 31 gives true, and selecting day 1 to day 30
			// gives false.
			EhPeriodoCompleto = PeriodoPermitido is not null && DataInicialSelecionada == PeriodoPermitido.Inicial && DataFinalSelecionada == PeriodoPermitido.Final;
			// The secondary date is hidden for custom periods and also whenever ExibirDataCompleta
			// is false.
			ExibeDataSecundaria = !EhPeriodoCustomizado && ExibirDataCompleta;
			// The highlight is dropped when the whole allowed period is selected.
			ExibeDataComDestaque = ExibirDataCompleta && !EhPeriodoCompleto;

			// A custom period leaves the popup open. Only a non-custom selection closes it.
			if (!e.PeriodoCustomizado)
			{
				PopupAberto = false;
			}

			// This must run after both dates are assigned, or the visibility checks would compare
			// the previous range.
			AtualizaBotoesNavegacao();
			DataSelecionadaAlterada?.Invoke(sender, e);
		}

		/// <summary>
		/// Delegated to the panel. The new range returns through
		/// PainelDatas_DataSelecionadaAlterada, which also refreshes the button visibility.
		/// </summary>
		private void DataAnterior_Click(object sender, RoutedEventArgs e)
		{
			ControlePainelDatas.DataAnterior();
		}

		/// <summary>
		/// Works the same way as DataAnterior_Click, in the opposite direction.
		/// </summary>
		private void ProximaData_Click(object sender, RoutedEventArgs e)
		{
			ControlePainelDatas.ProximaData();
		}
	}
}
