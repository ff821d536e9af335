namespace Cyreren.Services.Model;

/// <summary>
/// Grammatical gender of a type's labels; X_TIPOS.Genero stores 0 or 1.
/// </summary>
public enum eGenero
{
    Masculino,
    Feminino
}
