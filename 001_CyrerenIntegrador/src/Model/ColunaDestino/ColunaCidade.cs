/*
 * Describes the city column of the Cliente category. Its metadata is fixed, and ValorFromFonte
 * hands back the row's Cidade text for storage under eTipoColuna.Cidade.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaCidade : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Cidade;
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
                return "Cidade";
            }
        }

        public string Descricao
        {
            get
            {
                return "Cidade do cliente";
            }
        }

        public string Exemplo
        {
            get
            {
                // The sample is wrapped in literal double quotes, as every text column's Exemplo
                // here is. The numeric columns' samples have no quotes.
                return "\"São Paulo\"";
            }
        }

        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Cidade;
            }
        }

        /// <summary>
        /// Returns the Cidade text unchanged, with no trimming or case change.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Cidade;
        }
    }
}
