/*
 * Describes the third free-text product column. It has the same description and sample as the
 * other four, and slot number 3 connects ProdutoCampoExtra3, CampoTextoProduto3 and CampoProduto3.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaProdutoExtra3 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.ProdutoCampoExtra3;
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
                return "Campo extra 3";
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
        /// Slot 3, which must match TipoColuna and ValorFromFonte, or data lands in another
        /// numbered slot.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.CampoTextoProduto3;
            }
        }

        /// <summary>
        /// Returns CampoProduto3 unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.CampoProduto3;
        }
    }
}
