namespace ValraRen.Model;

/// <summary>
/// Settings a module opens with (each module has its own class).
/// </summary>
public interface IConfiguracoesModulo
{
}
