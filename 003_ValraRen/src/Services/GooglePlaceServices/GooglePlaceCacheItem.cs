using ValraRen.Model;

namespace ValraRen.Services.GooglePlaceServices
{
    /// <summary>
    /// Cache entry for one customer; the place id and the details are filled in by separate steps.
    /// </summary>
    internal class GooglePlaceCacheItem
    {
        public int ClienteID { get; set; }

        /// <summary>
        /// Identificador do local na API do Google.
        /// </summary>
        public string PlaceID { get; set; }

        /// <summary>
        /// Url da imagem do local do cliente.
        /// </summary>
        public string PhotoURL { get; set; }


        /// <summary>
        /// True once a details lookup has finished, even when it found nothing.
        /// </summary>
        public bool PlaceDetailsPesquisado { get; set; }

        public GooglePlaceResult PlaceDetails { get; set; }

    }
}
