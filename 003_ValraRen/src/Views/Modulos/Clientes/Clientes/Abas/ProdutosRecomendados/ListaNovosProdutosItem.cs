using System;

namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados
{
    /// <summary>
    /// Representa um item da lista de recomendação de novos produtos.
    /// </summary>
    public class ListaNovosProdutosItem
    {
        /// <summary>
        /// Obtém ou define o nome do produto.
        /// </summary>
        public string Produto { get; init; }
        /// <summary>
        /// Obtém ou define a marca do item.
        /// </summary>
        public string Marca { get; init; }
        /// <summary>
        /// Obtém ou define a linha do item.
        /// </summary>
        public string Linha { get; init; }
        /// <summary>
        /// Obtém ou define o grupo do item.
        /// </summary>
        public string Grupo { get; init; }
        /// <summary>
        /// Obtém ou define o subgrupo do item.
        /// </summary>
        public string Subgrupo { get; init; }
        /// <summary>
        /// Obtém ou define o campo 1 do item.
        /// </summary>
        public string Campo1 { get; init; }
        /// <summary>
        /// Obtém ou define o campo 2 do item.
        /// </summary>
        public string Campo2 { get; init; }
        /// <summary>
        /// Obtém ou define o campo 3 do item.
        /// </summary>
        public string Campo3 { get; init; }
        /// <summary>
        /// Obtém ou define o campo 4 do item.
        /// </summary>
        public string Campo4 { get; init; }
        /// <summary>
        /// Obtém ou define o campo 5 do item.
        /// </summary>
        public string Campo5 { get; init; }
        /// <summary>
        /// Obtém ou define a quantidade de venda diária.
        /// </summary>
        public float QuantidadePorDia { get; init; }
        /// <summary>
        /// Obtém ou define o valor de posição desse produto nessa lista.
        /// </summary>
        public float TotalizadorPosicao { get; init; }
        /// <summary>
        /// Obtém ou define a data da primeira venda do produto.
        /// </summary>
        public DateOnly PrimeiraVenda { get; init; }
        /// <summary>
        /// Obtém ou define a descrição dos dias da primeira venda para ser exibido na interface.
        /// </summary>
        public string PrimeiraVendaDiasDescricao { get; init; }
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
