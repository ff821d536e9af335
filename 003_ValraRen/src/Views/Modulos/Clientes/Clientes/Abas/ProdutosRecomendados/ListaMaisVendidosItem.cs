namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados
{
    /// <summary>
    /// Representa um produto recomendado na lista dos mais vendidos.
    /// </summary>
    public class ListaMaisVendidosItem
    {
        /// <summary>
        /// Obtém ou define o produto do item.
        /// </summary>
        public string Produto { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define a marca do item.
        /// </summary>
        public string Marca { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define a linha do item.
        /// </summary>
        public string Linha { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define o grupo do item.
        /// </summary>
        public string Grupo { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define o subgrupo do item.
        /// </summary>
        public string Subgrupo { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define o campo 1 do item.
        /// </summary>
        public string Campo1 { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define o campo 2 do item.
        /// </summary>
        public string Campo2 { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define o campo 3 do item.
        /// </summary>
        public string Campo3 { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define o campo 4 do item.
        /// </summary>
        public string Campo4 { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define o campo 5 do item.
        /// </summary>
        public string Campo5 { get; init; } = string.Empty;
        /// <summary>
        /// Obtém ou define o percentual de clientes que o item representa.
        /// </summary>
        public float PercentualClientes { get; init; }
        /// <summary>
        /// Obtém ou define a quantidade média do produto adquirido.
        /// </summary>
        public int QuantidadeMediaPorCliente { get; init; }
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
