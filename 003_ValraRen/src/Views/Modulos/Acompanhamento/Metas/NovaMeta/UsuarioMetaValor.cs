using System.ComponentModel;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta;

/// <summary>A user and the goal value typed for them in the new-goal wizard.</summary>
public class UsuarioMetaValor : INotifyPropertyChanged
{
    public event PropertyChangedEventHandler? PropertyChanged;

    public UsuarioCliente Usuario { get; init; } = null!;
    public string Nome { get; init; } = "";

    private decimal _valor;
    public decimal Valor
    {
        get => _valor;
        set
        {
            if (_valor == value) return;
            _valor = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Valor)));
        }
    }
}
