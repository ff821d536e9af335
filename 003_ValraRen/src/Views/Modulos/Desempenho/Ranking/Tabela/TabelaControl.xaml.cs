/*
 * Shows a ranking of entities as a WPF table. Bound dependency properties supply the ranked
 * (entity, value) pairs, the value element and the selection element, and a change to any of those
 * three rebuilds the rows and the column headers. Atualiza turns each pair into an
 * ItemListaRanking with a formatted value, a share of the total and a tie-aware position, and
 * PreenchaHeaders builds the header totals. The PropertyChanged weaving attribute makes the
 * privately set Lista and header properties notify their bindings when they are reassigned.
 * Selecting rows in the grid turns the selected entities' filters into a FiltrosRapidosAlterados
 * event.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Entidade = ValraRen.VirtualDatabase.DataModel.Entidade;

namespace ValraRen.Views.Modulos.Desempenho.Ranking.Tabela
{
    [AddINotifyPropertyChangedInterface]
    public partial class TabelaControl : UserControl, INotifyPropertyChanged
    {

        #region Properties        

        // Ativação da interface do modo completo
        public static readonly DependencyProperty ModoCompletoProperty = DependencyProperty.Register(nameof(ModoCompleto), typeof(bool), typeof(TabelaControl), new FrameworkPropertyMetadata(default(bool)));
        /// <summary>
        /// VirtualDatabase, like ModoCompleto, has no change callback, so setting it does not
        /// rebuild the table.
        /// </summary>
        public static readonly DependencyProperty VirtualDatabaseProperty = DependencyProperty.Register(nameof(VirtualDatabase), typeof(Database), typeof(TabelaControl), new FrameworkPropertyMetadata(null));
        /// <summary>
        /// ElementoValor, ElementoSelecao and RankingItens share OnPropriedadeChanged, so setting
        /// any one of them rebuilds the rows.
        /// </summary>
        public static readonly DependencyProperty ElementoValorProperty = DependencyProperty.Register(nameof(ElementoValor), typeof(IElemento), typeof(TabelaControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, new PropertyChangedCallback(OnPropriedadeChanged)));
        public static readonly DependencyProperty ElementoSelecaoProperty = DependencyProperty.Register(nameof(ElementoSelecao), typeof(IElementoFiltro), typeof(TabelaControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, new PropertyChangedCallback(OnPropriedadeChanged)));
        /// <summary>
        /// The metadata type uses object while the CLR wrapper uses dynamic; both compile to the
        /// same runtime tuple type, so the getter's cast works.
        /// </summary>
        public static readonly DependencyProperty RankingItensProperty = DependencyProperty.Register(nameof(RankingItens), typeof(List<(Entidade, object)>), typeof(TabelaControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, new PropertyChangedCallback(OnPropriedadeChanged)));


        public List<(Entidade, dynamic)> RankingItens
        {
            get { return (List<(Entidade, dynamic)>)GetValue(RankingItensProperty); }
            set { SetValue(RankingItensProperty, value); }
        }

        public IElementoFiltro ElementoSelecao
        {
            get { return (IElementoFiltro)GetValue(ElementoSelecaoProperty); }
            set { SetValue(ElementoSelecaoProperty, value); }
        }

        public IElemento ElementoValor
        {
            get { return (IElemento)GetValue(ElementoValorProperty); }
            set { SetValue(ElementoValorProperty, value); }
        }

        public Database VirtualDatabase
        {
            get { return (Database)GetValue(VirtualDatabaseProperty); }
            set { SetValue(VirtualDatabaseProperty, value); }
        }

        public bool ModoCompleto
        {
            get { return (bool)GetValue(ModoCompletoProperty); }
            set { SetValue(ModoCompletoProperty, value); }
        }

        /// <summary>
        /// These header objects are replaced on every rebuild by PreenchaHeaders.
        /// </summary>
        public ColunaTotal EntidadeHeader { get; private set; }
        public ColunaTotal ValorHeader { get; private set; }
        public ColunaTotal ValorPercentualHeader { get; private set; }
        public ColunaTotal PosicaoHeader { get; private set; }
        public ColunaTotal ProgressoHeader { get; private set; }

        public List<ItemListaRanking> Lista { get; private set; }
        public bool ColunaPercentualVisivel { get; private set; }
        public Style EstiloColunaTotal { get; private set; }
        /// <summary>
        /// The largest row percentage in Lista, or 0 when Lista is empty.
        /// </summary>
        public float PercentualMaximoRankingTabela { get; private set; }

        /// <summary>
        /// Reads ElementoSelecao directly, so it needs that property to be set.
        /// </summary>
        public bool TipoSelecaoEhCliente { get => ElementoSelecao.TipoElemento == eTipoSelecao.Cliente; }


        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        public TabelaControl()
        {
            InitializeComponent();
        }

        private static void OnPropriedadeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as TabelaControl)?.Atualiza();
        }
        /// <summary>
        /// Does nothing until all three inputs are set, so the bindings may arrive in any order. It
        /// assumes RankingItens is already sorted, because positions follow list order.
        /// </summary>
        private void Atualiza()
        {
            if (RankingItens == null || ElementoValor == null || ElementoSelecao == null)
            {
                return;
            }

            var valorTotal = ElementoValor.GetTotal();
            PreenchaHeaders(RankingItens, valorTotal);

            var posicao = 0;
            var lista = new List<ItemListaRanking>();

            // Equal consecutive values share a position and the next distinct value jumps ahead.
            // For values 10, 10, 8 the positions are 1, 1, 3. A first value of 0 matches this
            // start value but still gets position 1, because posicaoDesempate starts at 1.
            dynamic valorAnterior = 0;
            int posicaoDesempate = 1;
            foreach (var item in RankingItens)
            {
                posicao++;
                var posicaoCalculada = item.Item2 == valorAnterior ? posicaoDesempate : posicao;

                // The percentage is the value's share of the element total as a fraction: a value
                // of 25 with a total of 200 gives 0.125.
                lista.Add(new ItemListaRanking(item.Item1, item.Item2, ElementoValor.FormatoTotal((double)item.Item2), (float)((float)item.Item2 / valorTotal), posicaoCalculada));

                posicaoDesempate = posicaoCalculada;
                valorAnterior = item.Item2;
            }

            Lista = lista;
            PercentualMaximoRankingTabela = Lista == null || !Lista.Any()
                ? 0
                : Lista.Max(x => x.Percentual);
        }

        /// <summary>
        /// Rebuilds the entity, value, percentage and position headers from the row count and the
        /// element total.
        /// </summary>
        private void PreenchaHeaders(List<(Entidade, object)> ranking, double valorTotal)
        {
            ///Entidade
            var totalEntidade = ranking.Count;
            var nomeEntidade = totalEntidade == 1 ? ElementoSelecao.NomeSingular : ElementoSelecao.NomePlural;
            // The title is the singular name; the total is the formatted row count followed by the
            // lowercased singular name for exactly one row, or the plural name otherwise.
            this.EntidadeHeader = new ColunaTotal(ElementoSelecao.NomeSingular, totalEntidade.FormatAsNumeric() + $" {nomeEntidade.ToLower()}");

            ///Valor
            var nomeValor = ElementoValor.NomePlural;
            // A zero total is shown as "-"; any other total with the element's own total
            // format.
            var valorFormatadoTotal = valorTotal != 0 ? ElementoValor.FormatoTotal(valorTotal) : "-";
            // RankingServices decides from both elements whether the percentage column is shown.
            this.ColunaPercentualVisivel = RankingServices.PossuiPercentual(ElementoSelecao, ElementoValor);
            this.EstiloColunaTotal = ElementoValor.GetEstiloColuna();

            this.ValorHeader = new ColunaTotal(nomeValor, valorFormatadoTotal, ElementoValor.EstiloTotalColuna, eCorDestaque.Valor);

            ///Percentual
            var valorPercentualTotal = PreenchaPercentual(ElementoValor);
            this.ValorPercentualHeader = new ColunaTotal("% " + nomeValor, valorPercentualTotal, eEstiloTotalColuna.Percentual, eCorDestaque.Valor);


            ///Posicao
            this.PosicaoHeader = new ColunaTotal("Posição", "-", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
        }

        /// <summary>
        /// Percentage-type elements get "-" as their percentage total; any other category gets
        /// "100%".
        /// </summary>
        internal static string PreenchaPercentual(IElemento elementoValor)
        {
            if (elementoValor.CategoriaElemento is eCategoriaElemento.PercentualTotal
                or eCategoriaElemento.MetaPercentual
                or eCategoriaElemento.IndicadorPercentual)
            {
                return "-";
            }
            return "100%";
        }

        /// <summary>
        /// Without a database type no Filtro can be built, so the selection is ignored. Otherwise
        /// each selected row contributes one Filtro per pair in its entity's Filtros.
        /// </summary>
        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var tipoBanco = ElementoSelecao.TipoBanco;
            if (tipoBanco == null)
                return;
            var filtros = DataGridControl.SelectedItems.Cast<ItemListaRanking>().SelectMany(item => item.Entidade.Filtros.Select(cliente => new Filtro(tipoBanco.Value, cliente.Item1, cliente.Item2))).ToList();

            // The event fires only when at least one filter was produced, so clearing the
            // selection raises nothing.
            if (filtros.Any())
            {
                this.FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
            }
        }
    }
}
