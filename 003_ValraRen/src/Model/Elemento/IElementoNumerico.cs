namespace ValraRen.Model.Elemento;

/// <summary>
/// Marks an element whose total is a number (a measure rather than a dimension).
/// </summary>
public interface IElementoNumerico
{
}
