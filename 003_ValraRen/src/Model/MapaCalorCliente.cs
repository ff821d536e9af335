/*
 * Only settable properties: latitude and longitude as strings, an untyped value, a name.
 */
namespace ValraRen.Model
{
    public class MapaCalorCliente
    {
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        /// <summary>
        /// Declared as object, so it accepts any value.
        /// </summary>
        public object Valor { get; set; }
        public string Nome { get; set; }

    }
}
