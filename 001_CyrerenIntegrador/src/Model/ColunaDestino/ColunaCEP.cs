/*
 * Describes the CEP column that imported data can fill, in the Cliente category. Each metadata
 * property returns a fixed value, and ValorFromFonte copies the CEP text of one source row.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaCEP : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.CEP;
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
                return "CEP";
            }
        }

        public string Descricao
        {
            get
            {
                return "CEP do cliente";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"12345-000\"";
            }
        }

        /// <summary>
        /// Returns null, so this column maps to no eTipoColuna value. Reading .Value on it without
        /// checking HasValue throws InvalidOperationException.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Passes the CEP text through unchanged. A null linhaFonteDados throws
        /// NullReferenceException, as in every ValorFromFonte in this folder.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.CEP;
        }
    }
}
