/*
 * Describes the product-subgroup column of the Produto category. Its metadata is fixed, it is
 * stored under eTipoColuna.Subgrupo, and ValorFromFonte copies the row's Subgrupo text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaSubgrupo : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Subgrupo;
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
                return "Subgrupo";
            }
        }

        public string Descricao
        {
            get
            {
                return "Subgrupo do produto";
            }
        }

        public string Exemplo
        {
            get
            {
                // The sample is a narrower label than ColunaGrupo's "Bolas". This class does not
                // check that relation between group and subgroup.
                return "\"Bolas de praia\"";
            }
        }

        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Subgrupo;
            }
        }

        /// <summary>
        /// Returns Subgrupo unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Subgrupo;
        }
    }
}
