/*
 * Describes the fifth free-text product column. It shares the description and sample of the other
 * extra product columns, and slot number 5 links ProdutoCampoExtra5, CampoTextoProduto5 and
 * CampoProduto5.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaProdutoExtra5 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.ProdutoCampoExtra5;
            }
        }

        public eCategoriaColunaDestino Categoria
        {
            get
            {
                return eCategoriaColunaDestino.Produto;
            }
        }

        public string Nome
        {
            get
            {
                return "Campo extra 5";
            }
        }

        public string Descricao
        {
            get
            {
                return "Campo de texto adicional de produto, como \"Cor\", \"Categoria\", \"Código de barras\", \"Fabricante\" ou outro";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"Cor laranja\"";
            }
        }

        /// <summary>
        /// Slot 5, which must agree with TipoColuna and ValorFromFonte, or values move into another
        /// slot.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.CampoTextoProduto5;
            }
        }

        /// <summary>
        /// Returns CampoProduto5 unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.CampoProduto5;
        }
    }
}
