namespace ValraRen.Services.GooglePlaceService
{
    /// <summary>
    /// Objecto que carrega a requisição enviada à API Backend GooglePlace
    /// </summary>
    public struct GooglePlaceClienteRequest
    {
        #region Properties

        /// <summary>
        /// Nome do cliente a ser pesquisado.
        /// </summary>
        public string NomeCliente { get; set; }

        /// <summary>
        /// CNPJ do cliente a ser pesquisado.
        /// </summary>
        public string Cnpj { get; set; }

        /// <summary>
        /// Endereço do cliente a ser pesquisado.
        /// </summary>
        public string Endereco { get; set; }

        /// <summary>
        /// Cidade do cliente a ser pesquisado.
        /// </summary>
        public string Cidade { get; set; }

        /// <summary>
        /// Estado do cliente a ser pesquisado.
        /// </summary>
        public string Estado { get; set; }

        /// <summary>
        /// Latitude do da localização do cliente a ser pesquisado.
        /// </summary>
        public float Latitude { get; set; }

        /// <summary>
        /// Longitude do da localização do cliente ser pesquisado.
        /// </summary>
        public float Longitude { get; set; }

        #endregion
    }
}
