/*
 * Describes the product-group column of the Produto category. Its constant metadata maps it to
 * eTipoColuna.Grupo, and ValorFromFonte copies the row's Grupo text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaGrupo : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Grupo;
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
                return "Grupo";
            }
        }

        public string Descricao
        {
            get
            {
                return "Grupo do produto";
            }
        }

        public string Exemplo
        {
            get
            {
                // Literal quotes are part of the sample string, so the displayed sample is "Bolas"
                // including the quotes.
                return "\"Bolas\"";
            }
        }

        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Grupo;
            }
        }

        /// <summary>
        /// Returns Grupo unchanged, with no link to Subgrupo or Linha checked here.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Grupo;
        }
    }
}
