using ValraRen.Services.MetaServices;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    /// <summary>
    /// Wizard step of a goal split by filter: which kind of entity (product, city, rep...) the goal
    /// is split by.
    /// </summary>
    public partial class TipoFiltroView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        private readonly MetaCreateRequest _meta;
        public eEtapa Etapa => eEtapa.TipoFiltro;

        public List<Tipo> Tipos { get; }
        public Tipo? TipoSelecionado { get; set; }

        public event PropertyChangedEventHandler? PropertyChanged;
        public event EventHandler? ProximaEtapaInvocada;
        public event EventHandler? EtapaAnteriorInvocada;

        public TipoFiltroView(MetaCreateRequest meta, Database virtualDatabase)
        {
            _meta = meta;
            Tipos = virtualDatabase.Tipos.Where(tipo => tipo.Ativo).OrderBy(tipo => tipo.DescricaoSingular).ToList();
            TipoSelecionado = Tipos.FirstOrDefault(tipo => tipo.TipoColuna == meta.TipoFiltro) ?? Tipos.FirstOrDefault();
            InitializeComponent();
        }

        private void BotaoAvancar_Click(object sender, RoutedEventArgs e)
        {
            if (TipoSelecionado is null)
                return;

            // Another kind of entity makes the values typed for the previous one meaningless.
            if (_meta.TipoFiltro != TipoSelecionado.TipoColuna)
                _meta.Valores = [];
            _meta.TipoFiltro = TipoSelecionado.TipoColuna;
            ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
        }

        private void BotaoVoltar_Click(object sender, RoutedEventArgs e) => EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
    }
}
