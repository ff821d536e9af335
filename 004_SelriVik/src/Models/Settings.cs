/*
 * Stored as settings.json; records when the last completed import run finished.
 */
namespace SelriVik.Models;

public class Settings
{
    public DateTime DataUltimaImportacao { get; set; }
}
