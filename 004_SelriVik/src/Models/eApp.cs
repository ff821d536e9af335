/*
 * Two-value enumeration with the members Analises and Mapas.
 */
namespace SelriVik.Models;

public enum eApp
{
    Analises,
    Mapas
}
