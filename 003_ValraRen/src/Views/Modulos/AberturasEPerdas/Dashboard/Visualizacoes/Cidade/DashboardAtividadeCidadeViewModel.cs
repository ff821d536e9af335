/*
 * Loads each city's activity status at two dates in the background and compares them to fill three
 * city lists. The first date is the end of the selected period and the second is the day before it
 * starts. Load sets Carregando around the work and logs any failure instead of throwing, so on an
 * error the lists keep their previous contents. Setting LarguraTela notifies TelaGrande as well.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Serilog;
using ValraRen.Model;
using ValraRen.Services;
using Database = ValraRen.VirtualDatabase.DataModel.Database;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cidade;

/// <summary>
/// Activity dashboard by city: the cities opened, lost and recovered in the selected period, worked
/// out like DashboardAtividadeClienteViewModel does for customers.
/// </summary>
public class DashboardAtividadeCidadeViewModel(Database virtualDatabase) : INotifyPropertyChanged
{
    private readonly Database _virtualDatabase = virtualDatabase;
    private double _larguraTela;
    private bool _carregando;
    private IEnumerable<VirtualDatabase.DataModel.Cidade> _cidadesAbertasPeriodo = [];
    private IEnumerable<VirtualDatabase.DataModel.Cidade> _cidadesPerdidasPeriodo = [];
    private IEnumerable<VirtualDatabase.DataModel.Cidade> _cidadesRecuperadasPeriodo = [];

    public event PropertyChangedEventHandler? PropertyChanged;

    public double LarguraTela { get => _larguraTela; set { _larguraTela = value; OnPropertyChanged(); OnPropertyChanged(nameof(TelaGrande)); } }
    /// <summary>
    /// A width of 1000 or more is a large screen, so 999.5 is not.
    /// </summary>
    public bool TelaGrande => LarguraTela >= 1000;
    public bool Carregando { get => _carregando; private set { _carregando = value; OnPropertyChanged(); } }

    public IEnumerable<VirtualDatabase.DataModel.Cidade> CidadesAbertasPeriodo { get => _cidadesAbertasPeriodo; private set { _cidadesAbertasPeriodo = value; OnPropertyChanged(); } }
    public IEnumerable<VirtualDatabase.DataModel.Cidade> CidadesPerdidasPeriodo { get => _cidadesPerdidasPeriodo; private set { _cidadesPerdidasPeriodo = value; OnPropertyChanged(); } }
    public IEnumerable<VirtualDatabase.DataModel.Cidade> CidadesRecuperadasPeriodo { get => _cidadesRecuperadasPeriodo; private set { _cidadesRecuperadasPeriodo = value; OnPropertyChanged(); } }

    public async Task Load()
    {
        Carregando = true;
        try
        {
            var configuracoes = ConfiguracoesAtividade.GetFromPreferences();
            bool desconsiderarDevolucoes = Preferencias.GetPreferencias().DesconsiderarDevolucoes;
            var db = _virtualDatabase;
            // This local function fixes the settings, the returns preference and the database
            // once, so both dates are computed in the same way.
            List<ElementoTipoAtividade> AtividadeEm(DateOnly data) => AtividadeService.GetAtividadeNaData(
                new Model.Elemento.Cidade(db), data, db.PeriodoSelecionado, db.PeriodoPermitido, configuracoes, desconsiderarDevolucoes).ToList();

            // Both snapshots run one after the other on one background task. The day before the
            // start date gives the state on entering the period, so a start on 1 March reads the
            // last day of February.
            var (atual, anterior) = await Task.Run(() => (AtividadeEm(db.DataFinalSelecionada), AtividadeEm(db.DataInicialSelecionada.AddDays(-1))));
            var inicio = db.DataInicialSelecionada;
            var fim = db.DataFinalSelecionada;
            // These are the cities already inactive on entering the period; a hash set keeps the
            // recovered check cheap.
            var inativasAntes = anterior.Where(x => x.TipoAtividade == eTipoAtividade.Inativo).Select(x => x.ElementoID).ToHashSet();

            // A city counts as opened when its first sale falls inside the period, with both ends
            // included.
            CidadesAbertasPeriodo = Cidades(atual.Where(x => x.PrimeiraVenda >= inicio && x.PrimeiraVenda <= fim));
            // Lost means inactive at the end, with inactivity setting in during the period. With 6
            // months and a last sale on 10 January, inactivity begins on 10 July, and the city
            // counts only if 10 July lies in the period.
            CidadesPerdidasPeriodo = Cidades(atual.Where(x => x.TipoAtividade == eTipoAtividade.Inativo
                && x.UltimaVenda.AddMonths(configuracoes.MesesParaSeTornarInativo) >= inicio
                && x.UltimaVenda.AddMonths(configuracoes.MesesParaSeTornarInativo) <= fim));
            // Recovered means inactive on the day before the period and no longer inactive at its
            // end.
            CidadesRecuperadasPeriodo = Cidades(atual.Where(x => inativasAntes.Contains(x.ElementoID) && x.TipoAtividade != eTipoAtividade.Inativo));
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Dashboard de atividade de cidades]: Erro");
        }
        finally
        {
            Carregando = false;
        }
    }

    /// <summary>
    /// The join maps IDs to cities from CidadesForaPeriodo and keeps the order of the activity
    /// list. IDs with no matching city are dropped.
    /// </summary>
    private List<VirtualDatabase.DataModel.Cidade> Cidades(IEnumerable<ElementoTipoAtividade> atividades) =>
        atividades.Select(x => x.ElementoID)
                  .Join(_virtualDatabase.CidadesForaPeriodo, id => id, cidade => cidade.ID, (id, cidade) => cidade)
                  .ToList();

    /// <summary>
    /// CallerMemberName fills in the calling property's name.
    /// </summary>
    private void OnPropertyChanged([CallerMemberName] string? nome = null) =>
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nome));
}
