using Cyreren.Services.Model;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Media;

namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados
{
    /// <summary>
    /// Representa um item da lista fixa de tipos.
    /// </summary>
    public struct ListaTipoItem
    {
        /// <summary>
        /// Obtém o Tipo
        /// </summary>
        public eTipo Tipo { get; init; }
        /// <summary>
        /// Obtém o nome do Tipo.
        /// </summary>
        public string Nome { get; init; }
        /// <summary>
        /// Obtém a quantidade.
        /// </summary>
        public string QuantidadeFormatada { get; init; }
        /// <summary>
        /// Obtém o icone
        /// </summary>
        public ImageSource Icone { get; init; }

        /// <summary>
        /// Compara se é igual a um outro
        /// </summary>
        public override bool Equals([NotNullWhen(true)] object? obj)
        {
            // A null or any object that is not a ListaTipoItem is never equal, including a boxed
            // value of another type that shares the same Tipo.
            if (obj is not ListaTipoItem listaTipoItem) return false;
            // Only Tipo is compared, so entries whose Nome, QuantidadeFormatada or Icone differ
            // still count as equal when they have the same type.
            return Tipo == listaTipoItem.Tipo;
        }
    }
}
