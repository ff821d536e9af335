/*
 * Describes the column for the start of a client's CNPJ. Unlike the full CNPJ column, it maps to a
 * database type, CNPJParcial, and ValorFromFonte reads the row's CNPJInicial value.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaCNPJParte1 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.CNPJParte1;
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
                return "CNPJ (Início)";
            }
        }

        public string Descricao
        {
            get
            {
                return "8 primeiros dígitos do CNPJ do cliente, sem os pontos, apenas números";
            }
        }

        public string Exemplo
        {
            get
            {
                // The sample "11222333" equals the digits before the slash in ColunaCNPJ's sample
                // "11.222.333/0001-81" with the dots removed.
                return "\"11222333\"";
            }
        }

        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.CNPJParcial;
            }
        }

        /// <summary>
        /// Returns CNPJInicial as stored. Nothing here trims the value to eight characters or drops
        /// characters that are not digits.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.CNPJInicial;
        }
    }
}
