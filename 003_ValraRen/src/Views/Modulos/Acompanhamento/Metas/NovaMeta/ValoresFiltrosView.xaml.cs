/*
 * Builds one editable row per entity of the chosen filter kind and writes the typed values back to
 * the shared request. The rows come from the names of entities with sales over the year ending at
 * the allowed period's end, each pre-filled with the value the request already holds for that
 * name. Leaving the step in either direction stores the non-zero rows and their sum on the
 * request. Only moving forward also demands at least one non-zero row.
 */
using ValraRen.Model.Elemento;
using ValraRen.Services.MetaServices;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.VirtualDatabase.DataModel;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    /// <summary>
    /// Wizard step of a goal split by filter: the goal value of each entity of the chosen kind (the
    /// entities that sold in the last 12 months). The goal's total is their sum.
    /// </summary>
    public partial class ValoresFiltrosView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        private readonly MetaCreateRequest _meta;
        public eEtapa Etapa => eEtapa.ValoresFiltros;

        public ObservableCollection<MetaFiltroItemCreateRequest> Valores { get; }

        public event PropertyChangedEventHandler? PropertyChanged;
        public event EventHandler? ProximaEtapaInvocada;
        public event EventHandler? EtapaAnteriorInvocada;

        public ValoresFiltrosView(MetaCreateRequest meta, Database virtualDatabase)
        {
            _meta = meta;

            var elementoFiltro = ElementoFactory.GetElementoFiltro(SelecaoHelpers.GetTipoRelatorioFromTipoColuna(meta.TipoFiltro), virtualDatabase);
            var final = virtualDatabase.PeriodoPermitido.Final;
            // The window starts one day after final minus a year, so it covers exactly one year
            // ending on final. Distinct merges entities that share a name into a single row.
            var nomes = new Valor(virtualDatabase)
                .GetTotalPorEntidade(elementoFiltro, final.AddYears(-1).AddDays(1), final, true)
                .Keys.Select(entidade => entidade.Nome)
                .Distinct()
                .OrderBy(nome => nome);

            // Rows are matched to earlier values by name, and new names start at 0. An earlier
            // value whose name is no longer listed is dropped on the next AtualizaMeta.
            Valores = new ObservableCollection<MetaFiltroItemCreateRequest>(nomes.Select(nome => new MetaFiltroItemCreateRequest
            {
                Filtro = nome,
                Valor = meta.Valores?.FirstOrDefault(valor => valor.Filtro == nome)?.Valor ?? 0
            }));
            InitializeComponent();
        }

        private void AtualizaMeta()
        {
            // Zero rows are left out, so the goal's total equals the sum of the stored entries.
            _meta.Valores = Valores.Where(valor => valor.Valor != 0).ToList();
            _meta.Valor = _meta.Valores.Sum(valor => valor.Valor);
        }

        private void BotaoAvancar_Click(object sender, RoutedEventArgs e)
        {
            AtualizaMeta();
            if (_meta.Valores.Count == 0)
            {
                MessageBox.Show("Informe a meta de pelo menos um item.", "Meta");
                return;
            }
            ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
        }

        private void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            // Saving before going back keeps the typed values when the user returns to this step.
            AtualizaMeta();
            EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
        }
    }
}
