/*
 * Describes the product-name column of the Produto category. Its constant metadata maps it to
 * eTipoColuna.Produto, and ValorFromFonte returns the row's Produto text, which per the sample may
 * combine a code and a name.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaProduto : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Produto;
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
                return "Nome do Produto";
            }
        }

        public string Descricao
        {
            get
            {
                return "Nome do produto, código ou ambos";
            }
        }

        public string Exemplo
        {
            get
            {
                // The sample pairs a code and a name in one string ("121 - ..."). The class keeps
                // that string whole and does not split it.
                return "\"121 - Bola de Praia Laranja\"";
            }
        }

        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Produto;
            }
        }

        /// <summary>
        /// Returns Produto unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Produto;
        }
    }
}
