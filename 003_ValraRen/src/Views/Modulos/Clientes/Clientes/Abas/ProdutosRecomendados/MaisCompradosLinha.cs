using System;

namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados
{
    /// <summary>
    /// Representa uma linha para a relação de produtos mais comprados pelo cliente.
    /// </summary>
    public class MaisCompradosLinha
    {
        /// <summary>
        /// Obtém o nome do produto.
        /// </summary>
        public string Nome { get; init; }
        /// <summary>
        /// Obtém o valor da soma das vendas do produto.
        /// </summary>
        public decimal Valor { get; init; }
        /// <summary>
        /// Obtém o percentual que essa linha representa.
        /// </summary>
        public float Percentual { get; init; }
        /// <summary>
        /// Obtém a data da última compra do produto.
        /// </summary>
        public DateOnly UltimaCompra { get; init; }
        /// <summary>
        /// Obtém a descrição da data da última compra.
        /// </summary>
        public string DescricaoUltimaCompra { get; init; }
    }
}
