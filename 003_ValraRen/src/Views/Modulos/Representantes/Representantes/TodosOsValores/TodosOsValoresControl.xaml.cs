/*
 * Turns a representative's sales into indicator cards and raises an event to open a report when a
 * card is clicked. Setting Options triggers the work: its sales, product sales and database go to
 * AtualizaIndicadores. That method computes one card per accessible element on a background thread
 * and replaces Indicadores, which notifies bindings through PropertyChanged. A button click reads
 * the selection type from the button's Tag, looks up the element and raises AbrirRelatorio with a
 * module and its settings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.Common;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Representantes.Representantes.TodosOsValores
{
    /// <summary>
    /// One card. TipoSelecao identifies the card when clicked and decides its display order.
    /// </summary>
    public record Indicador(string Titulo, SolidColorBrush Cor, Brush CorFundo,
        ImageSource Imagem, string ValorFormatado, string Descricao,
        eTipoSelecao TipoSelecao, string DescricaoClick);

    /// <summary>
    /// Interaction logic for TodosOsValoresControl.xaml
    /// </summary>
    public partial class TodosOsValoresControl : UserControl, INotifyPropertyChanged
    {
        public ControleOptions Options
        {
            get => (ControleOptions)GetValue(OptionsProperty);
            set => SetValue(OptionsProperty, value);
        }

        /// <summary>
        /// The change callback reruns the indicator computation for every new Options value. With
        /// the null default, no cards are computed until Options is set.
        /// </summary>
        public static readonly DependencyProperty OptionsProperty = DependencyProperty.Register(
            "Options", typeof(ControleOptions), typeof(TodosOsValoresControl), new FrameworkPropertyMetadata(null,
                FrameworkPropertyMetadataOptions.None, OnOptionsChanged));

        private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as TodosOsValoresControl)?.OnOptionsChanged();
        }

        public List<Indicador> Indicadores
        {
            get => _indicadores;
            private set
            {
                // Equals on two lists compares references. Each recomputation builds a new list,
                // so a recomputation always raises PropertyChanged.
                if (Equals(_indicadores, value))
                    return;

                _indicadores = value;
                OnPropertyChanged();
            }
        }

        public event EventHandler<AbrirRelatorioEventArgs> AbrirRelatorio;

        public event PropertyChangedEventHandler PropertyChanged;

        private List<Indicador> _indicadores = new List<Indicador>();

        public TodosOsValoresControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returning when Options becomes null leaves the previously computed cards in place.
        /// </summary>
        public async void OnOptionsChanged()
        {
            if (Options == null)
                return;

            await AtualizaIndicadores(Options.VendasDoRepresentante, Options.VendasProdutosDoRepresentante, Options.Database);
        }

        private async Task AtualizaIndicadores(
            List<Venda> vendas, List<VendaProduto> vendasProdutos, VirtualDatabase.DataModel.Database _virtualDatabase)
        {
            // An empty list is rejected just like a null one, both with ArgumentNullException.
            if (vendas == null || vendas.Count == 0)
                throw new ArgumentNullException(nameof(vendas));
            if (vendasProdutos == null || vendasProdutos.Count == 0)
                throw new ArgumentNullException(nameof(vendasProdutos));

            // Order items and representatives never get a card.
            var naoExibir = new[] { eTipoSelecao.ItemDePedido, eTipoSelecao.Representante };

            // Filtering runs in sequence and totals run in parallel. OrderBy then sets the display
            // order by GetOrder rather than by thread completion. The await returns to the
            // caller's context before Indicadores is assigned.
            Indicadores = await Task.Run(() =>
                ElementoFactory.GetElementos(_virtualDatabase)
                    .Where(x => x.PossuiAcesso && x.CategoriaElemento != eCategoriaElemento.Nenhuma && !naoExibir.Contains(x.TipoElemento))
                    .AsParallel()
                    .Select(x =>
                    {
                        var valor = x.GetTotal(vendas, vendasProdutos);
                        // A total of exactly 1 uses the singular name. Totals of 0 or 2 use the
                        // plural.
                        var titulo = valor == 1 ? x.NomeSingular : x.NomePlural;
                        return new Indicador(titulo, x.Cor,
                            x.Cor.ApplyOpacity(0.2), x.Icone,
                            GetValorFormatado(x, valor), x.Descricao, x.TipoElemento,
                            GetDescricaoClick(x, valor));
                    })
                    .OrderBy(tipo => tipo.TipoSelecao.GetOrder())
                    .ToList());

            // Runs on worker threads and uses the captured database and sales lists. When the
            // element maps to a database entity and the total is exactly 1, the card shows the
            // name of the first entity listed instead of the number. Otherwise FormatoTotal
            // formats the number.
            string GetValorFormatado(IElemento elemento, double valor)
            {
                if (!elemento.TipoBanco.HasValue || valor != 1)
                    return elemento.FormatoTotal.Invoke(valor);

                var bancoElemento = EntidadeFactory.GetNovaInstanciaDeEntidade(elemento.TipoBanco.Value);
                return bancoElemento.Lista(_virtualDatabase, vendasProdutos, vendas).First().Nome;
            }
        }

        /// <summary>
        /// What a click on an indicator opens: the sales report grouped by it, or its history.
        /// </summary>
        private static string GetDescricaoClick(IElemento elemento, double valor) =>
            elemento.PermiteFiltroDados
                ? $"Ver vendas por {elemento.NomeSingular.ToLower()}"
                : $"Ver histórico de {elemento.NomePlural.ToLower()}";

        private void BotaoIndicador_Click(object sender, RoutedEventArgs e)
        {
            // Only a Button whose Tag holds an eTipoSelecao opens anything. Other senders or tags
            // are ignored.
            if (!(sender is Button button))
                return;

            if (!(button.Tag is eTipoSelecao tipoSelecao))
                return;

            AbreModuloIndicador(tipoSelecao);
        }

        private void AbreModuloIndicador(eTipoSelecao tipoSelecao)
        {
            // Without Options or a subscriber the click does nothing.
            if (Options == null || AbrirRelatorio == null)
                return;

            var elemento = ElementoFactory.GetElemento(tipoSelecao, Options.Database);
            // Uses the same PermiteFiltroDados test as GetDescricaoClick, so the card's click text
            // matches what opens. Filterable elements get report settings, the rest dashboard
            // settings.
            var opcoesAbertura = elemento.PermiteFiltroDados
                ? (IConfiguracoesModulo)new ConfiguracoesRelatorioVendas(tipoSelecao)
                : new ConfiguracoesDashboardVendas(tipoSelecao);
            var modulo = elemento.PermiteFiltroDados
                ? eModulo.RelatorioVendas
                : eModulo.DashboardVendas;
            AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(modulo, opcoesAbertura));
        }

        /// <summary>
        /// CallerMemberName supplies the name, e.g. "Indicadores" when called from that setter.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
