/*
 * Pairs a type with an id and a text value. The constructor fixes these, since the setters are
 * private. Equality is defined over those fields.
 */
namespace Cyreren.Services.Model;

public class Filtro
{
    public eTipo Tipo { get; private set; }

    public int? Id { get; private set; }

    public string? Valor { get; private set; }

    public Filtro(eTipo tipo, int id, string valor)
    {
        this.Tipo = tipo;
        Id = id;
        Valor = valor;
    }

    public override bool Equals(object? obj)
    {
        if (obj is Filtro filtro)
            return this.Tipo.Equals(filtro.Tipo) && Id == filtro.Id && Valor!.Equals(filtro.Valor);
        else
            return false;
    }

    /// <summary>
    /// Id is left out of the hash, but filters that are equal under Equals still share Tipo and
    /// Valor, so their hashes agree.
    /// </summary>
    public override int GetHashCode()
    {
        int hashCode = -761150184;
        hashCode = hashCode * -1521134295 + Tipo.GetHashCode();
        hashCode = hashCode * -1521134295 + EqualityComparer<string?>.Default.GetHashCode(Valor);
        return hashCode;
    }
}
