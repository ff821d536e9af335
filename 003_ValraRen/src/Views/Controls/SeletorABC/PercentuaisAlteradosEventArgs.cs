namespace ValraRen.Views.Controls.SeletorABC;

/// <summary>
/// Define os argumentos de eventos que serão dados quando um novo
/// tipo de seleção seja escolhida pelo usuário.
/// </summary>
public class PercentuaisAlteradosEventArgs
{
    public int ClasseA { get; init; }

    public int ClasseB { get; init; }

    public int ClasseC { get; init; }

    /// <summary>
    /// Holds the percentages as they were when the popup closed after a change.
    /// </summary>
    public PercentuaisAlteradosEventArgs(int classeA, int classeB, int classeC)
    {
        ClasseA = classeA;
        ClasseB = classeB;
        ClasseC = classeC;
    }
}
