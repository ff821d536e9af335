using ValraRen.Model.Elemento;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Status;

namespace Views.Modulos.Clientes.Clientes.Abas.VisaoGeral;

public partial class HistoricoVM
{
    private List<StatusMes> _statusUltimosMeses = [];

    /// <summary>
    /// The client's status per month of the selected period (StatusMes.UltimosMeses).
    /// </summary>
    public List<StatusMes> StatusUltimosMeses
    {
        get => _statusUltimosMeses;
        private set
        {
            if (Equals(_statusUltimosMeses, value)) { return; }
            _statusUltimosMeses = value;
            OnPropertyChanged(nameof(StatusUltimosMeses));
        }
    }

    /// <summary>
    /// An indicator's click text: the client's status per month, the same for every indicator
    /// (neither the element nor its total changes it).
    /// </summary>
    private string CarregarStatusUltimosMeses(IElemento elemento, double total) =>
        "Status do cliente nos últimos meses:" + Environment.NewLine + string.Join(Environment.NewLine, StatusUltimosMeses.Select(x => x.Descricao));
}
