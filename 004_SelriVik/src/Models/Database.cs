/*
 * Holds a file name, a URL and a last-modified timestamp.
 */
namespace SelriVik.Models;

public class Database
{
    public string fileName { get; set; } = string.Empty;
    public string url { get; set; } = string.Empty;
    public DateTime lastModifiedDate { get; set; }
}
