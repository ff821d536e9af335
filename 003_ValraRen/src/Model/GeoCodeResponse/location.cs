/*
 * Latitude and longitude are kept as strings, not parsed numbers.
 */
namespace ValraRen.Model.GeoCodeResponse
{
    public class location
    {
        public string lat { get; set; }
        public string lng { get; set; }
    }
}
