/*
 * Describes the state column of the Cliente category. Its metadata is fixed, it is stored under
 * eTipoColuna.UF, and ValorFromFonte supplies the row's Estado text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaEstado : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Estado;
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
                return "Estado";
            }
        }

        public string Descricao
        {
            get
            {
                return "Estado do cliente";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"SP\"";
            }
        }

        /// <summary>
        /// The database type is named UF, not Estado, so searches by eTipoColuna for this column
        /// must use UF.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.UF;
            }
        }

        /// <summary>
        /// Returns Estado as read. There is no check that it is a two-letter code like the sample
        /// "SP".
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Estado;
        }
    }
}
