using System;

namespace ValraRen.Services.GooglePlaceService
{
    /// <summary>
    /// Objecto que carrega a resposta da API Backend GooglePlace C#
    /// </summary>
    public struct GooglePlaceClienteResponse
    {
        #region Properties

        /// <summary>
        /// CNPJ do cliente a ser pesquisado.
        /// </summary>
        public string Cnpj { get; set; }

        /// <summary>
        /// Latitude do da localização do cliente.
        /// </summary>
        public float Latitude { get; set; }

        /// <summary>
        /// Longitude do da localização do cliente.
        /// </summary>
        public float Longitude { get; set; }

        /// <summary>
        /// Id da localização do cliente solicitado.
        /// </summary>
        public string GooglePlaceID { get; set; }

        /// <summary>
        /// Data de criação do dado pra uso das validações internas.
        /// </summary>
        public DateTime DataInclusao { get; set; }

        #endregion
    }
}
