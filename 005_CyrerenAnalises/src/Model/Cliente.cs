/*
 * Declares an empty client model class with no members.
 */
namespace Cyreren.Analises.Model
{
    public class Cliente
    {
    }
}
