/*
 * Latitude and longitude, both kept as settable strings rather than numbers.
 */
namespace ValraRen.Model;

public interface ILocalizavel
{
    public String Latitude { get; set; }
    public String Longitude { get; set; }
}
