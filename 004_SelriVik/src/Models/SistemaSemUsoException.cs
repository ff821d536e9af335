/*
 * Thrown when recent usage is too low to run; Main logs a warning and exits without error.
 */
namespace SelriVik.Models;

public class SistemaSemUsoException : Exception
{
}
