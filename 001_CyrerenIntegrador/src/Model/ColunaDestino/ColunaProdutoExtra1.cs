/*
 * Describes the first of five free-text product columns. They share Descricao and Exemplo, and
 * each uses its slot number to pick the import type, the database type and the LinhaFonteDados
 * property read.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaProdutoExtra1 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.ProdutoCampoExtra1;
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
                return "Campo extra 1";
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
        /// Slot 1 here matches ProdutoCampoExtra1 and CampoProduto1. The three must change
        /// together, or values go to another slot.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.CampoTextoProduto1;
            }
        }

        /// <summary>
        /// Returns CampoProduto1 unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.CampoProduto1;
        }
    }
}
