using Cyreren.Integrador.Model.ColunaDestino;

namespace Cyreren.Integrador.Views.ConfigurarImportacao
{
    /// <summary>
    /// A group of destination columns in the menu of ConfigurarImportacaoView.
    /// </summary>
    public class Categoria
    {
        public Categoria(eCategoriaColunaDestino categoriaColuna, string nome, string descricao)
        {
            CategoriaColuna = categoriaColuna;
            Nome = nome;
            Descricao = descricao;
        }

        public eCategoriaColunaDestino CategoriaColuna { get; }

        public string Nome { get; }

        public string Descricao { get; }
    }
}
