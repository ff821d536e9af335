/*
 * Location type string plus the coordinates of one geocoding result.
 */
namespace ValraRen.Model.GeoCodeResponse
{

    public class geometry
    {
        public string location_type { get; set; }
        public location location { get; set; }
    }
}
