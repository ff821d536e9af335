namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados
{
    /// <summary>
    /// Representa um item de recomendação na lista de satisfação.
    /// </summary>
    public class ListaSatisfacaoItem
    {
        /// <summary>
        /// Obtém ou define o nome do produto.
        /// </summary>
        public string Produto { get; init; }
        /// <summary>
        /// Obtém ou define a marca do produto.
        /// </summary>
        public string Marca { get; init; }
        /// <summary>
        /// Obtém ou define a linha do produto.
        /// </summary>
        public string Linha { get; init; }
        /// <summary>
        /// Obtém ou define o grupo do produto.
        /// </summary>
        public string Grupo { get; init; }
        /// <summary>
        /// Obtém ou define o subgrupo do produto.
        /// </summary>
        public string Subgrupo { get; init; }
        /// <summary>
        /// Obtém ou define o campo 1 do produto.
        /// </summary>
        public string Campo1 { get; init; }
        /// <summary>
        /// Obtém ou define o campo 2 do produto.
        /// </summary>
        public string Campo2 { get; init; }
        /// <summary>
        /// Obtém ou define o campo 3 do produto.
        /// </summary>
        public string Campo3 { get; init; }
        /// <summary>
        /// Obtém ou define o campo 4 do produto.
        /// </summary>
        public string Campo4 { get; init; }
        /// <summary>
        /// Obtém ou define o campo 5 do produto.
        /// </summary>
        public string Campo5 { get; init; }
        /// <summary>
        /// Obtém ou define a taxa de retorno para esse produto em relação ao cliente.
        /// </summary>
        public float TaxaDeRetorno { get; init; }
        /// <summary>
        /// Obtém ou define a quantidade de clientes.
        /// </summary>
        public int Clientes { get; init; }
        /// <summary>
        /// Obtém ou define se o cliente já adquiriu.
        /// </summary>
        public bool JaAdquirido { get; init; }
        /// <summary>
        /// Obtém a descrição de que se o cliente já adquiriu, utilizado pelo template das coleções
        /// </summary>
        public string JaAdquiridoDescricao => JaAdquirido ? "Já adquirido" : "";
    }
}
