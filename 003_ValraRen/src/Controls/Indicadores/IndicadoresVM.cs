using System.ComponentModel;
using System.Windows.Input;
using Controls.Indicadores;

namespace ValraRen.Views.Modulos.Acompanhamento;

/// <summary>
/// View model of IndicadoresControl: the indicators grouped by category, the text of the period
/// they are compared with, and the click on one of them.
/// </summary>
public class IndicadoresVM : INotifyPropertyChanged
{
    private List<IndicadorCategoria> _categorias = [];
    public List<IndicadorCategoria> Categorias
    {
        get => _categorias;
        private set { _categorias = value; OnPropertyChanged(nameof(Categorias)); }
    }

    private string? _descricaoPeriodoAnterior;
    public string? DescricaoPeriodoAnterior
    {
        get => _descricaoPeriodoAnterior;
        set { _descricaoPeriodoAnterior = value; OnPropertyChanged(nameof(DescricaoPeriodoAnterior)); }
    }

    public event EventHandler<IndicadorClicadoEventArgs>? IndicadorClicado;
    public event PropertyChangedEventHandler? PropertyChanged;

    public void Atualiza(IEnumerable<Indicador>? indicadores)
    {
        Categorias = (indicadores ?? [])
            .GroupBy(indicador => indicador.Categoria)
            .Select(g => new IndicadorCategoria { Categoria = g.Key, Indicadores = g.ToList() })
            .ToList();
    }

    public void ClicaIndicador(Indicador indicador) => IndicadorClicado?.Invoke(this, new IndicadorClicadoEventArgs(indicador.TipoSelecao));

    /// <summary>
    /// Bound by each indicator of the control, with the indicator as the parameter.
    /// </summary>
    public ICommand ClicarIndicador => new ComandoIndicador(this);

    sealed class ComandoIndicador(IndicadoresVM vm) : ICommand
    {
        public event EventHandler? CanExecuteChanged { add { } remove { } }
        public bool CanExecute(object? parameter) => parameter is Indicador;
        public void Execute(object? parameter) => vm.ClicaIndicador((Indicador)parameter!);
    }

    void OnPropertyChanged(string propriedade) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propriedade));
}
