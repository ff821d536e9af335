/*
 * Describes the email column of the Cliente category. Its metadata is fixed and it has no database
 * column type; ValorFromFonte returns the row's Email text, which according to the description may
 * hold more than one address.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaEmail : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Email;
            }
        }

        public eCategoriaColunaDestino Categoria
        {
            get
            {
                return eCategoriaColunaDestino.Cliente;
            }
        }

        public string Nome
        {
            get
            {
                return "Email";
            }
        }

        public string Descricao
        {
            get
            {
                return "Um ou mais emails de contato do cliente";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"cliente@empresa.example\"";
            }
        }

        /// <summary>
        /// Null: this column has no eTipoColuna mapping. Code reading this property has to treat
        /// the missing value as "no typed column".
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns Email as one string. No splitting into separate addresses or format validation
        /// happens here.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Email;
        }
    }
}
