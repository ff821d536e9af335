/*
 * One named part of an address, with long and short forms plus type tags.
 */
namespace ValraRen.Model.GeoCodeResponse
{

    public class address_component
    {
        public string long_name { get; set; }
        public string short_name { get; set; }
        public string[] types { get; set; }
    }
}
