/*
 * Describes the CNPJ column for the Cliente category. The properties return fixed text for
 * display, and ValorFromFonte returns the row's CNPJTotal value without changing it.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaCNPJ : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.CNPJ;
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
                return "CNPJ";
            }
        }

        public string Descricao
        {
            get
            {
                return "CNPJ ou outro identificador único do cliente";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"11.222.333/0001-81\"";
            }
        }

        /// <summary>
        /// Null here, unlike ColunaCNPJParte1, which maps to eTipoColuna.CNPJParcial. Only that
        /// partial CNPJ column has a database column type.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns CNPJTotal as stored. This class removes no dots, slash or dash, so the value
        /// keeps whatever punctuation the source row already had.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.CNPJTotal;
        }
    }
}
