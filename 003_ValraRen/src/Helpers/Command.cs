using System.Windows.Input;

namespace ValraRen.Helpers;

/// <summary>
/// Classe que representa um comando WPF que não possui parâmetros
/// Normalmente recebe uma Action e usa como Execute e um Func<bool> como CanExecute
/// </summary>

public class Command : ICommand
{
    private Action _TargetExecuteMethod;
    private Func<bool>? _TargetCanExecuteMethod;

    public Command(Action executeMethod)
    {
        _TargetExecuteMethod = executeMethod;
    }

    public Command(Action executeMethod, Func<bool> canExecuteMethod)
    {
        _TargetExecuteMethod = executeMethod;
        _TargetCanExecuteMethod = canExecuteMethod;
    }

    /// <summary>
    /// This class never raises this event, so bindings only re-query CanExecute when WPF does so on
    /// its own.
    /// </summary>
    public event EventHandler? CanExecuteChanged;

    /// <summary>
    /// Verifica se o comando pode ser executado. É invocada pelo Binding do WPF
    /// </summary>
    /// <param name="parameter">Parâmetro do comando, nesse caso não há sendo representado como um Command sem parâmetros</param>
    /// <returns>Execução de comando</returns>

    public bool CanExecute(object? parameter)
    {
        // A supplied predicate takes precedence. Without one, the command is enabled whenever an
        // execute action exists.
        if (_TargetCanExecuteMethod is not null)
            return _TargetCanExecuteMethod();

        if (_TargetExecuteMethod is not null)
            return true;

        return false;
    }

    /// <summary>
    /// Executa o comando. É invocada pelo Binding do WPF
    /// </summary>
    /// <param name="parameter">Parâmetro do comando, nesse caso não há sendo representado como um Command sem parâmetros</param>

    public void Execute(object? parameter)
    {
        // The command parameter is ignored, and only the stored action runs.
        _TargetExecuteMethod?.Invoke();
    }
}
