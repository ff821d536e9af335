/*
 * Top level of a geocoding reply: a status string and an array of results.
 */
namespace ValraRen.Model.GeoCodeResponse
{

    public class GoogleGeoCodeResponse
    {
        public string status { get; set; }
        public results[] results { get; set; }
    }
}
