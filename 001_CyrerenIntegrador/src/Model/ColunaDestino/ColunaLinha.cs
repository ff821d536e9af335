/*
 * Describes the product-line column of the Produto category. Its metadata is fixed, it is stored
 * as eTipoColuna.Linha, and ValorFromFonte copies the row's Linha text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaLinha : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Linha;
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
                return "Linha";
            }
        }

        public string Descricao
        {
            get
            {
                return "Linha do produto";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"Brinquedos de praia\"";
            }
        }

        /// <summary>
        /// Maps to eTipoColuna.Linha, distinct from the import type eTipoColunaImportacao.Linha
        /// returned by TipoColuna.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Linha;
            }
        }

        /// <summary>
        /// Returns Linha unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Linha;
        }
    }
}
